' Constructors that validate the given license key into IsValid, some also storing the file name,
' and passing a parent window to nagUI.SetParent only when the check fails. On a failed check the
' key is cleared, the notice is shown, and IsValid is then set to True, so every constructor that
' returns leaves IsValid True.
Imports Support

Namespace BraveRia
Partial Public Class STL
    Public Sub New(ByVal key As String)
        LicenseChecker.LicenseKey = key
        IsValid = LicenseChecker.Validate(LicenseChecker.LicenseMode.Normal)
        If IsValid = False Then
            LicenseChecker.LicenseKey = ""
            ShowNagScreen()
            IsValid = True
        End If

    End Sub
    Public Sub New(ByVal key As String, ByVal fileName As String)
        LicenseChecker.LicenseKey = key
        IsValid = LicenseChecker.Validate(LicenseChecker.LicenseMode.Normal)
        _fileName = fileName
        If IsValid = False Then
            LicenseChecker.LicenseKey = ""
            ShowNagScreen()
            IsValid = True
        End If
    End Sub
    Public Sub New(ByVal key As String, ByVal parent As System.Windows.Forms.IWin32Window)
        LicenseChecker.LicenseKey = key
        IsValid = LicenseChecker.Validate(LicenseChecker.LicenseMode.Normal)
        If IsValid = False Then
            nagUI.SetParent(parent)
            LicenseChecker.LicenseKey = ""
            ShowNagScreen()
            IsValid = True
        End If

    End Sub
    Public Sub New(ByVal key As String, ByVal fileName As String, ByVal parent As System.Windows.Forms.IWin32Window)
        LicenseChecker.LicenseKey = key
        IsValid = LicenseChecker.Validate(LicenseChecker.LicenseMode.Normal)
        _fileName = fileName
        If IsValid = False Then
            nagUI.SetParent(parent)
            LicenseChecker.LicenseKey = ""
            ShowNagScreen()
            IsValid = True
        End If
    End Sub
    ''' <summary>
    ''' If showing the notice throws, Err.Description appears in a critical message box and the
    ''' exception is rethrown, so the constructor fails and no instance is returned.
    ''' </summary>
    Private Sub ShowNagScreen()
        Try
            nagUI.ShowNag("LICENSE_NOTICE")
        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.Critical)
            Throw
        End Try
    End Sub

End Class
End Namespace
