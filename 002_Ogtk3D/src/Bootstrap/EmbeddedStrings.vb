' Stand-in for the control's hidden string table. The real table is not in the repository and is
' not recovered here: ReadString gives a distinct placeholder per id and never the original text.
Namespace Bootstrap
    Friend Class EmbeddedStrings

        Private Sub New()
        End Sub

        Friend Shared Function ReadString(ByVal id As Integer) As String
            Return "#" & id.ToString()
        End Function
    End Class
End Namespace
