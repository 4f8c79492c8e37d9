Imports System
Imports System.Globalization
Imports LogicNP.CryptoLicensing

Namespace Ogtk3D
''' <summary>
''' Has only shared members, and the private constructor prevents instances.
''' </summary>
Friend Class LicData

    Private Sub New()

    End Sub

    ''' <summary>
    ''' While this is non-empty, every IsValidKey call builds a new CryptoLicense. While it is
    ''' empty, the first license built is reused.
    ''' </summary>
    Friend Shared cryptoKey As String = ""

    ''' <summary>
    ''' Returns True only if feature featureNumber is present and either feature
    ''' isRedistributableFeat is present or the local machine code appears in UserData. Any
    ''' exception returns False.
    ''' </summary>
    Friend Shared Function IsValidKey() As Boolean
        Try
            Dim validationKey As String
            validationKey = GetValidationKey()

            If _crypto Is Nothing OrElse cryptoKey <> "" Then
                _crypto = New CryptoLicense(cryptoKey, validationKey)
            End If

            If _crypto.Status <> LicenseStatus.Valid AndAlso _crypto.Status <> CType(524352, LicenseStatus) Then
                Dim status As LicenseStatus = _crypto.Status
            End If

            If _crypto.IsFeaturePresentEx(featureNumber, False) Then
                If _crypto.IsFeaturePresentEx(isRedistributableFeat, False) Then
                    Return True
                ElseIf MachineCodesMatch() Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the string two hex digits at a time and appends the matching character when its value
    ''' is below 127; larger values are dropped. For example, "41FF42" gives "AB".
    ''' </summary>
    Private Shared Function GetValidationKey() As String
        Dim s As String = "<VALIDATION_KEY_HEX>"

        Dim KeyStr As String = ""

        Dim I As Integer = 1
        While I <= s.Length
            Dim intValue As Long = Long.Parse(Mid(s, I, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)

            If intValue < 127 Then
                KeyStr = KeyStr & Chr(intValue)
            End If

            I += 2
        End While

        Return KeyStr
    End Function

    Private Shared Function MachineCodesMatch() As Boolean
        Dim myCode As String = _crypto.GetLocalMachineCodeAsString()

        ' The check is a substring test, so the machine code can sit anywhere within UserData.
        If Not _crypto.UserData.Contains(myCode) Then
            Return False
        End If

        Return True
    End Function

    Private Shared _crypto As CryptoLicense
    Private Const featureNumber As Integer = 909
    Private Const isRedistributableFeat As Integer = 990
    Private Const allowDebugger As Boolean = True
    Private Const allowNetwork As Boolean = True
End Class
End Namespace
