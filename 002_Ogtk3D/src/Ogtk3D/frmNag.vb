' Shows a topmost message window whose close button stays disabled during a short countdown. A
' one-second timer checks a shared Stopwatch against the limit, updates the button text on each
' tick, and enables the button once the time has passed. Links in the text open through the shell.
Namespace Ogtk3D
Public Class frmNag

    Private Shared stpw As Stopwatch
    Sub New(ByVal messageID As String)

        ' This call is required by the designer.
        InitializeComponent()
        Me.TopMost = True
        ' The message text is appended to whatever text the designer already placed in the box.
        RichTextBox1.Text &= messageID
        Me.Timer1.Interval = 1000
        stpw = New Stopwatch
        ' Add any initialization after the InitializeComponent() call.
        AddHandler Timer1.Tick, AddressOf MyTimer
        Timer1.Enabled = True
        stpw.Start()
        Timer1.Start()
        Me.btnCloseNag.Text = AppLogStrings.WaitingNag
        Me.btnCloseNag.Enabled = False
    End Sub

    Public Property RichText() As String

        Get

            Return RichTextBox1.Text
        End Get
        Set(ByVal value As String)

            RichTextBox1.Text = value
        End Set


    End Property


    Private Sub MyTimer(ByVal sender As Object, ByVal e As EventArgs)
        ' The seconds left are rounded from three minus the elapsed time, so at 1.2 seconds
        ' elapsed the button shows 2.
        Dim STime As Integer = CInt(Math.Round(3 - stpw.Elapsed.TotalSeconds))
        Me.btnCloseNag.Text = AppLogStrings.WaitNag & STime.ToString() & AppLogStrings.SecondsNag

        ' The button is enabled after 2.5 seconds, which the one-second ticks normally reach on
        ' the third tick.
        If stpw.Elapsed.TotalSeconds >= 2.5 Then

            Me.btnCloseNag.Text = AppLogStrings.OkNag

            Me.btnCloseNag.Enabled = True
            stpw.Stop()
            Me.Timer1.Stop()
            stpw = Nothing
            ' Both are cleared so no later tick can run the countdown again.
            Me.Timer1 = Nothing
        End If
    End Sub

    Private Sub btnCloseNag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseNag.Click
        Me.Close()
    End Sub


    Private Sub RichTextBox1_LinkClicked(ByVal sender As System.Object, _
                                         ByVal e As System.Windows.Forms.LinkClickedEventArgs) _
            Handles RichTextBox1.LinkClicked
        Dim link As String = e.LinkText

        Try
            Me.Cursor = Cursors.AppStarting
            ' Passes the clicked link text to the shell, which opens it with the default handler.
            Process.Start(link)
        Catch ex As Exception
            ' Any failure to launch shows a message box, and the cursor is reset on both the
            ' success and failure paths.
            Me.Cursor = Nothing
            MsgBox(AppLogStrings.BrowseError)
        Finally
            Me.Cursor = Nothing
        End Try


    End Sub

End Class
End Namespace
