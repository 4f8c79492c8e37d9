Namespace Ogtk3D
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNag
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNag))
        Me.btnCloseNag = New System.Windows.Forms.Button()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'btnCloseNag
        '
        Me.btnCloseNag.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnCloseNag.Enabled = False
        Me.btnCloseNag.Location = New System.Drawing.Point(3, 214)
        Me.btnCloseNag.Name = Bootstrap.EmbeddedStrings.ReadString(86)
        Me.btnCloseNag.Size = New System.Drawing.Size(361, 23)
        Me.btnCloseNag.TabIndex = 0
        Me.btnCloseNag.Text = AppLogStrings.OkNag
        Me.btnCloseNag.UseVisualStyleBackColor = True
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RichTextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextBox1.Location = New System.Drawing.Point(3, 3)
        Me.RichTextBox1.Margin = New System.Windows.Forms.Padding(6)
        Me.RichTextBox1.Name = Bootstrap.EmbeddedStrings.ReadString(120)
        Me.RichTextBox1.Size = New System.Drawing.Size(361, 211)
        Me.RichTextBox1.TabIndex = 1
        Me.RichTextBox1.Text = resources.GetString(Bootstrap.EmbeddedStrings.ReadString(145))
        '
        'frmNag
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(367, 240)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.btnCloseNag)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = Bootstrap.EmbeddedStrings.ReadString(180)
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnCloseNag As System.Windows.Forms.Button
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
End Namespace
