' Decides binary versus ASCII from at most the first six bytes: any part containing SOLID, in any
' case, means ASCII, so a binary file whose header starts with solid is read as ASCII.
Imports System.IO

Namespace BraveRia
Partial Public Class STL
    Private Function DetectBinary() As Boolean
        Dim header As String = "", index As Integer
        Dim s() As String
        Dim matches As Integer
        Try
            Using fs As FileStream = OpenFileStream()
                ' With no stream the answer is binary.
                If fs Is Nothing Then Return True
                Dim lastIndex As Integer
                If fs.Length > 5 Then
                    lastIndex = 5
                Else
                    ' Shorter files are read whole; an empty one skips the loop, finds no match
                    ' and is classed binary.
                    lastIndex = CInt(fs.Length) - 1
                End If
                For index = 0 To lastIndex
                    If fs.CanRead Then
                        header += Chr(fs.ReadByte())
                    End If
                Next
            End Using
        Catch
            Throw
        End Try
        s = header.Split({vbLf, vbTab, vbCr}, StringSplitOptions.None)

        matches = 0
        If s.Length > 0 Then
            For Each v As String In s
                If InStr(v.ToUpperInvariant, "SOLID") > 0 Then
                    matches = matches + 1
                End If
            Next
        End If
        If matches > 0 Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
End Namespace
