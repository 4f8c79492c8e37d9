' Stand-in for LogicNP.CryptoLicensing, a commercial licence library that is not served here.
' It validates nothing and always refuses: the status is never Valid, no feature is present and
' the licence carries no user data.
Imports System.Security.Cryptography
Imports System.Text

Namespace LogicNP.CryptoLicensing
    Public Enum LicenseStatus
        Valid = 0
        NotValidated = 1
    End Enum

    Public Class CryptoLicense
        Public Sub New(licenseCode As String, validationKey As String)
        End Sub

        Public ReadOnly Property Status As LicenseStatus
            Get
                Return LicenseStatus.NotValidated
            End Get
        End Property

        Public ReadOnly Property UserData As String
            Get
                Return ""
            End Get
        End Property

        Public Function IsFeaturePresentEx(feature As Integer, checkOnly As Boolean) As Boolean
            Return False
        End Function

        ' A code for this machine: a hash of its name and user, in Base64.
        Public Function GetLocalMachineCodeAsString() As String
            Using sha As SHA1 = SHA1.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName & "|" & Environment.UserName)))
            End Using
        End Function
    End Class
End Namespace
