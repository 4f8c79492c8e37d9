' Shows a topmost message whose close button stays disabled for a short countdown. The constructor
' appends the given text to the rich text box, then starts a shared stopwatch and a one-second
' timer; each tick relabels the button with the remaining seconds until enough time passes, then
' enables it and stops both. Clicked links open through Process.Start.
Namespace BraveRia
Public Class frmNag

    'members
    Private Shared sw As Stopwatch
    ''' <summary>Timer interval in ms, countdown seconds, and seconds until the button enables.</summary>
    Private Const Dev_LimitExpireWarning As Integer = 1000
    Private Const DevTotalNagWarnTime As Integer = 3
    Private Const Dev_LimitExpireCalc As Double = 2.5

    'properties
    Public Property RichText() As String
        Get
            Return RichTextBox1.Text
        End Get
        Set(ByVal value As String)
            RichTextBox1.Text = value
        End Set
    End Property

    'ctors, dtors
    Public Sub New(ByVal messageID As String)

        Me.InitializeComponent()
        Me.TopMost = True

        Dim Trailer As String = messageID

        Me.RichTextBox1.Text += Trailer

        Timer1.Interval = Dev_LimitExpireWarning
        sw = New Stopwatch()

        AddHandler Timer1.Tick, AddressOf Me.Timer1_Tick

        Timer1.Enabled = True
        sw.Start()
        Timer1.Start()

        Me.btnCloseNag.Text = My.Resources.Dev_LimitExpire  'Close this message
        Me.btnCloseNag.Enabled = False

    End Sub

    'methods
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cntdnVal As Integer
        ' Ticks come about once a second, so near 1 s this shows 3 - 1 = 2 and near 2 s shows 1.
        cntdnVal = Math.Round((DevTotalNagWarnTime - sw.Elapsed.TotalSeconds))
        Me.btnCloseNag.Text = (My.Resources.Dev_LimitExpireCntdn & cntdnVal.ToString & My.Resources.Dev_LimitExpireSecs)

        ' With one-second ticks, 2.5 s is first reached on the tick near 3 s, which replaces the
        ' countdown text just set with the close label.
        If sw.Elapsed.TotalSeconds >= Dev_LimitExpireCalc Then
            Me.btnCloseNag.Text = My.Resources.Dev_LimitExpire 'Close this message
            Me.btnCloseNag.Enabled = True
            sw.Stop()
            Timer1.Stop()
            sw = Nothing
            Timer1 = Nothing
        End If
    End Sub

    Private Sub btnCloseNag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseNag.Click
        Me.Close()
    End Sub

    Private Sub RichTextBox1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles RichTextBox1.LinkClicked
        Dim uri As String = e.LinkText

        Try
            Me.Cursor = Cursors.AppStarting
            Process.Start(uri)
        Catch msgX As Exception
            ' The cursor is reset before the message box opens, so the busy cursor is not shown
            ' over it.
            Me.Cursor = Nothing
            Dim sAns As MsgBoxResult = MsgBox(My.Resources.DisclaimerWorldXErr, MsgBoxStyle.Critical)
        Finally
            Me.Cursor = Nothing
        End Try
    End Sub

End Class
End Namespace
