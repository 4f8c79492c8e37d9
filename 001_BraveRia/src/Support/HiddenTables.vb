' Stand-ins for BraveRia's hidden string and number tables. Their data is not in the repository and
' is not recovered here: StringTable gives a distinct placeholder per id and never the original
' text; IntLiterals gives 0 for every id and leaves arrays as they are.
Namespace Support
    Friend Class StringTable

        Private Sub New()
        End Sub

        Friend Shared Function ReadString(ByVal id As Integer) As String
            Return "#" & id.ToString()
        End Function
    End Class

    Friend Class IntLiterals

        Private Sub New()
        End Sub

        Friend Shared Function GetInt(ByVal id As Integer) As Integer
            Return 0
        End Function

        Friend Shared Function GetInt32(ByVal id As Integer) As Integer
            Return 0
        End Function

        Friend Shared Function GetValue(ByVal id As Integer) As Integer
            Return 0
        End Function

        Friend Shared Function ReadInt32(ByVal id As Integer) As Integer
            Return 0
        End Function

        Friend Shared Function GetSingle(ByVal id As Integer) As Single
            Return 0
        End Function

        Friend Shared Function ReadSingle(ByVal id As Integer) As Single
            Return 0
        End Function

        Friend Shared Function GetDouble(ByVal id As Integer) As Double
            Return 0
        End Function

        Friend Shared Sub ReadArray(ByVal values As Integer(), ByVal id As Integer)
        End Sub
    End Class
End Namespace
