' Decides whether the product is licensed. It builds a CryptoLicense from the shared key field and
' a validation string that DecodeValidationKey assembles from hex digits, then tests feature
' numbers on that license. The license object is kept in a shared field so later calls can reuse
' it. Any exception during the check makes the answer False.
Imports LogicNP.CryptoLicensing
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO

Namespace Bootstrap
Friend Class LicenseChecker

    Private Const CFMCONSTFREERIDER As Integer = 909
    Private Const CFMPROFESSIONALRIDER As Integer = 990
    Private Const ISBUGCHECK As Boolean = True
    Private Const THEMODULEBUILD As Boolean = True
    Private Shared _license As CryptoLicense
    Friend Shared _licenseKey As String = ""

    Private Sub New()
    End Sub

    Friend Shared Function IsLicensed() As Boolean
        Try

            Dim ProcNm As String = DecodeValidationKey()

            ' The license is rebuilt when none is cached, and on every call while a key is set, so
            ' a changed key takes effect on the next check.
            If _license Is Nothing OrElse _licenseKey <> "" Then
                _license = New CryptoLicense(_licenseKey, ProcNm)
            End If

            Select Case _license.Status
                Case LicenseStatus.Valid

            End Select

            ' Without feature 909 the answer is False. With both 909 and 990 it is True. With 909
            ' alone, the machine code must appear in the license user data.
            If (Not _license.IsFeaturePresentEx(CFMCONSTFREERIDER, False)) Then
                Return False
            Else
                If (_license.IsFeaturePresentEx(CFMPROFESSIONALRIDER, False)) Then
                    Return True
                Else
                    If DoPcCheck() Then
                        Return True
                    End If
                    Return False
                End If
            End If

        Catch
            Return False
        End Try
    End Function


    Private Shared Function DecodeValidationKey() As String

        Dim codeString As String = "44522d4153"
        Dim f As Integer
        Dim st As String = ""
        ' Walks the text two characters at a time, parsing each pair as one hexadecimal character
        ' code; codes of 0x7F or above are dropped.
        For f = 1 To codeString.Length() Step 2
            Dim o As Long = Long.Parse(Mid(codeString, f, 2), Globalization.NumberStyles.HexNumber, _
                                              CultureInfo.InvariantCulture)
            If (o < &H7F) Then
                st = st & Chr(CInt(o))
            End If
        Next
        Return st

    End Function

    Private Shared Function DoPcCheck() As Boolean
        ' Passes only when the license user data contains this computer's machine code as a
        ' substring.
        Dim s1 As String = _license.GetLocalMachineCodeAsString
        If Not _license.UserData.Contains(s1) Then

            Return False
        End If

        Return True
    End Function


End Class
End Namespace
