' Shows a single modal nag dialog, owned by the window registered through SetParent, and keeps the
' form and its rich text in shared fields.
Namespace Ogtk3D

Public Class NagPrompt
    Private Shared m_parentForm As System.Windows.Forms.IWin32Window
    Private Shared frm As frmNag
    Private Shared m_RichText As String = ""

    ''' <summary>
    ''' Call this before ShowNag so the dialog gets this owner.
    ''' </summary>
    Public Shared Sub SetParent(parent As System.Windows.Forms.IWin32Window)
        m_parentForm = parent
    End Sub

    Public Shared Sub ShowNag(MessageID As String)

        ' Make sure we have only one instance of the form
        If frm Is Nothing Then
            frm = New frmNag("")
            m_RichText = frm.RichText
            Try
                Dim ret As DialogResult = frm.ShowDialog(m_parentForm)
            Catch ex As Exception
                Throw
            End Try
        End If

    End Sub

End Class

End Namespace
