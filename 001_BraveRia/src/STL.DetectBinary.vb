Imports System.IO

Namespace BraveRia
Partial Public Class STL
    ''' <summary>
    ''' The file counts as binary unless "SOLID" appears, case-insensitively, in the first six
    ''' bytes. A binary file whose header starts with "solid" is therefore treated as ASCII.
    ''' </summary>
    Private Function DetectBinary() As Boolean
        Dim isAscii As String = "", value As Integer
        Dim s() As String
        Dim flips As Integer
        Try
            Using fs As FileStream = OpenFileStream()
                ' With no stream the file is reported as binary.
                If fs Is Nothing Then Return True
                Dim buffer As Integer
                ' Reads indexes 0 to 5, six bytes. A shorter file is read in full, and an empty
                ' one reads nothing and counts as binary.
                If fs.Length > 5 Then
                    buffer = 5
                Else
                    buffer = CInt(fs.Length) - 1
                End If
                For value = 0 To buffer
                    If fs.CanRead Then
                        isAscii += Chr(fs.ReadByte())
                    End If
                Next
            End Using
        Catch
            Throw
        End Try
        ' Because the bytes are split on line breaks and tabs, "SOLID" must lie within one piece.
        s = isAscii.Split({vbLf, vbTab, vbCr}, StringSplitOptions.None)

        isAscii = ""
        flips = 0
        If s.Length > 0 Then
            For Each v As String In s
                If InStr(v.ToUpperInvariant, "SOLID") > 0 Then
                    flips = flips + 1
                End If
            Next
        End If
        s = New String(7) {}
        If flips > 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
End Namespace
