Namespace BraveRia
    ''' <summary>
    ''' BraveRia's licence reminder. Only one is shown per process; it is modal and owned by the
    ''' parent when SetParent was called first.
    ''' </summary>
    Friend Class nagUI
        Private Shared m_parentForm As System.Windows.Forms.IWin32Window
        Private Shared frm As frmNag

        Friend Shared Sub SetParent(parent As System.Windows.Forms.IWin32Window)
            m_parentForm = parent
        End Sub

        Friend Shared Sub ShowNag(MessageID As String)
            If frm Is Nothing Then
                frm = New frmNag("")
                frm.ShowDialog(m_parentForm)
            End If
        End Sub
    End Class
End Namespace
