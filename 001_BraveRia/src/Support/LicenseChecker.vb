Imports LogicNP.CryptoLicensing
Imports System.Globalization

Namespace Support
    ''' <summary>
    ''' BraveRia's licence check (the logic of LicData.cs): a licence is valid when it has the
    ''' feature of its mode (Normal 900 for STL, Standard 901 for OBJ, Runtime 902 for IBF) and either
    ''' the redistributable feature 990 or user data holding this machine's code. Any failure,
    ''' including a malformed key, counts as unlicensed.
    ''' </summary>
    Friend Class LicenseChecker

        Friend Enum LicenseMode
            Normal
            Runtime
            Standard
        End Enum

        Private Const RedistributableFeature As Integer = 990
        Private Shared _crypto As CryptoLicense
        Friend Shared LicenseKey As String = ""

        Private Sub New()
        End Sub

        Friend Shared Function Validate(ByVal mode As LicenseMode) As Boolean
            Dim feature As Integer
            Select Case mode
                Case LicenseMode.Normal
                    feature = 900
                Case LicenseMode.Standard
                    feature = 901
                Case Else
                    feature = 902
            End Select
            Try
                ' A licence object is rebuilt on every call while the key is non-empty; with an
                ' empty key the first object is reused.
                If _crypto Is Nothing OrElse LicenseKey <> "" Then
                    _crypto = New CryptoLicense(LicenseKey, GetValidationKey())
                End If
                If Not _crypto.IsFeaturePresentEx(feature, False) Then Return False
                Return _crypto.IsFeaturePresentEx(RedistributableFeature, False) OrElse
                       _crypto.UserData.Contains(_crypto.GetLocalMachineCodeAsString())
            Catch
                Return False
            End Try
        End Function

        Friend Shared Function IsTrial(ByVal mode As LicenseMode) As Boolean
            Return Not Validate(mode)
        End Function

        ''' <summary>
        ''' Decodes the hex-encoded validation key, two digits a character, dropping values of 127
        ''' and above.
        ''' </summary>
        Private Shared Function GetValidationKey() As String
            Dim key As String = "VALIDATION_KEY_HEX_PLACEHOLDER"
            Dim result As String = ""
            For pos As Integer = 1 To key.Length Step 2
                Dim value As Long = Long.Parse(Mid(key, pos, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
                If value < 127 Then result &= Chr(CInt(value))
            Next
            Return result
        End Function
    End Class
End Namespace
