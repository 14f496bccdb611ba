Partial Public Class LicenseLib
    ''' <summary>
    ''' This shared key is set by RSALoadKeys and read by RSAVerifySignature. Until keys are loaded
    ''' it is Nothing, and verification then ends in the Catch and returns False.
    ''' </summary>
    Private Shared RSA As Security.Cryptography.RSACryptoServiceProvider

    ''' <summary>Lit la licence de AppName dans la table @IXVINOR_LIC (écrite par SaveInDb).</summary>
    Friend Shared Sub LoadFromDB()
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Every row is fetched, and the match for AppName is searched in code rather than in SQL.
        oRset.DoQuery("SELECT ""Name"", ""U_InstallNr"", ""U_NbUsers"", ""U_Expire"", ""U_Options"", ""U_Signature"" FROM ""@IXVINOR_LIC""")
        ' Hyphens become underscores on both sides, so "App-1" in the table matches AppName
        ' "App_1". The loop stops at the first match or at the end.
        Do Until oRset.EoF OrElse CStr(oRset.Fields.Item(0).Value).Replace("-", "_") = _AppName.Replace("-", "_")
            oRset.MoveNext()
        Loop
        If oRset.EoF Then
            ' With no matching row, all fields are reset, so no earlier license data survives.
            _InstallNr = "" : _NbUsers = 0 : _ExpirationDate = #1/1/1980# : _Options = "" : _Signature = ""
        Else
            _InstallNr = oRset.Fields.Item(1).Value
            _NbUsers = oRset.Fields.Item(2).Value
            _ExpirationDate = oRset.Fields.Item(3).Value
            _Options = oRset.Fields.Item(4).Value
            _Signature = oRset.Fields.Item(5).Value
        End If
        ObsaTix.Objets.ReleaseComObject(oRset)
        ' The signature is not checked here. A non-empty value only marks the license as
        ' ForValidate.
        _Statut = If(_Signature = "", enLicenseStatut.Empty, enLicenseStatut.ForValidate)
    End Sub

    Private Shared Sub RSALoadKeys(ByVal pKeyBlob As String)
        ' A new provider is created on each call, so the previous key is replaced.
        RSA = New Security.Cryptography.RSACryptoServiceProvider
        ' The blob must be base 64. Unlike in verification, a decoding error is not caught here.
        RSA.ImportCspBlob(Convert.FromBase64String(pKeyBlob))
    End Sub

    ''' <summary>Vérifie la signature (base 64) de pData avec la clé publique chargée ; une signature illisible ne vérifie pas.</summary>
    Private Shared Function RSAVerifySignature(ByVal pData As String, ByVal pSignature As String) As Boolean
        Try
            ' The data is hashed as UTF-8 with SHA1. Invalid base 64 or a missing key throws, and
            ' the Catch turns that into False.
            Return RSA.VerifyData(Text.Encoding.UTF8.GetBytes(pData), "SHA1", Convert.FromBase64String(pSignature))
        Catch
            Return False
        End Try
    End Function
End Class
