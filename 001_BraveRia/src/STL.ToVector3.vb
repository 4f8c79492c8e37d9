' Entry point for loading: DetectBinary chooses binary or ASCII, then ImportBehavior picks the
' loader, with any value other than CalculateNormal or ImportNormal going to the no-normal loader.
Imports OpenTK

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' returns nothing if no file is set
    ''' throw error with ascii length less than 12
    ''' </summary>
    Public Overloads Function ToVector3() As Vector3()()
        ' A blank or missing FileName returns Nothing before the file is opened and before any
        ' result field changes.
        If FileName = "" OrElse My.Computer.FileSystem.FileExists(FileName) = False Then Return Nothing
        ' DetectBinary opens and closes the file; the chosen loader opens it again.
        If DetectBinary() = True Then
            Select Case _importBehavior
                Case LoadBehavior.CalculateNormal
                    Return LoadBinaryCalculateNormal()
                Case LoadBehavior.ImportNormal
                    Return LoadBinaryImportNormal()
                Case Else
                    Return LoadBinaryNoNormal()
            End Select

        Else
            If My.Computer.FileSystem.GetFileInfo(FileName).Length < 12 Then Throw New OverflowException
            Select Case _importBehavior
                Case LoadBehavior.CalculateNormal
                    Return LoadAsciiCalculateNormal()
                Case LoadBehavior.ImportNormal
                    Return LoadAsciiImportNormal()
                Case Else
                    Return LoadAsciiNoNormal()
            End Select

        End If

    End Function
End Class
End Namespace
