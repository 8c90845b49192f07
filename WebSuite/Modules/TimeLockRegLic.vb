Imports System.Security.Cryptography
Imports System.Text

'Registration of this copy: the settings file's [REGISTRATION] section names the company and the number of
'paid users, signed by the publisher; a copy without a registration that the public key verifies is refused
Public Module TimeLockRegLic
    ''' <summary>
    ''' The public key can check a signature but cannot produce one.
    ''' </summary>
    Private Const PublicKeyXml As String = "<RSAKeyValue><Modulus>uZmQaaoMGq9GjDdfXWA7iMcC28bhw7IeHxlXGYNWqcDieaDxCKlD9nVrkSBkRKsf87YqQPlayumHdx4Li6TQE1J/AkkdKiPkcaIwZ91m8bLGXP1WXmJUuRonZ/krhG9h3iu2XQd6HLlmZiL/EwrRSvj2shzzoNCyA2NlySlRRzs=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    ''' <summary>
    ''' Reset to 0 on each check and set only after a signature verifies.
    ''' </summary>
    Public gvi_NumOfPaidUsers As Integer

    Public Function ff_GetSettings(ByVal pSection As String, ByVal pKey As String, ByVal pIniPath As String) As String
        Return BQClassLibrary.GlobalProc.ff_GetSettings(pSection, pKey, pIniPath)
    End Function

    Public Function gf_IsLicencedCopy(ByRef psStatus As String, ByRef psValidate As String) As Boolean
        ' The settings path comes from the session, so this needs a current HTTP context with
        ' gs_SettingPath set.
        Dim lsIniPath As String = HttpContext.Current.Session("gs_SettingPath")
        Dim lsCompany As String = ff_GetSettings("REGISTRATION", "CompanyName", lsIniPath)
        Dim lsUsers As String = ff_GetSettings("REGISTRATION", "NumOfUsers", lsIniPath)
        Dim lsKey As String = ff_GetSettings("REGISTRATION", "RegKey", lsIniPath)
        gvi_NumOfPaidUsers = 0
        Try
            ' A company name, a numeric user count and a key must all be present before any
            ' signature check.
            If lsCompany <> "" AndAlso lsKey <> "" AndAlso IsNumeric(lsUsers) Then
                Using rsaKey As New RSACryptoServiceProvider()
                    rsaKey.FromXmlString(PublicKeyXml)
                    ' The signed text is the company and the user count joined by '|', UTF-8
                    ' encoded and checked with SHA1; company X with 5 users is checked as 'X|5'. A
                    ' key that is not valid Base64 throws FormatException, which counts as
                    ' unregistered.
                    If rsaKey.VerifyData(Encoding.UTF8.GetBytes(lsCompany & "|" & lsUsers), "SHA1", Convert.FromBase64String(lsKey)) Then
                        gvi_NumOfPaidUsers = CInt(lsUsers)
                        Return True
                    End If
                End Using
            End If
        Catch ex As FormatException
        End Try
        ' Every failed path ends here with this status text and a return of False.
        psStatus = "Status: This copy of Web Suite is not registered. Please contact your administrator to register it."
        Return False
    End Function
End Module
