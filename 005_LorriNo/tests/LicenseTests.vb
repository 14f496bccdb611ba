Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports St = LorriNo.LicenseLib.enLicenseStatut

' The licence. No key, licence or signature is made: stored licences carry a signature that
' does not verify, and the licence server (not replaced) fails at once, there being no network.
Public Class LicenseTests
    Implements IDisposable
    Private ReadOnly Sortie As New StringWriter, Console0 As TextWriter = Console.Out

    Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(Console0)
    End Sub

    ' A company with the licence table and fields, OUSR with the users given (code, licence flag),
    ' and the application's licence row when pExpire is given.
    Private Sub Societe(pCompanyDB As String, Optional pExpire As Date? = Nothing, Optional pNbUsers As Integer = 1, Optional pUsers As String = "")
        TestCompany.Connect(pCompanyDB)
        SBOTools.SBOcomp.UserName = "manager"
        LicenseLib.AppName = "L37-App"
        TestCompany.Exec("CREATE TABLE OUSR (USER_CODE NVARCHAR(25))")
        Dim Modif As Boolean
        LicenseLib.CheckInstall(Modif)
        Assert.True(Modif)
        For Each u In pUsers.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            TestCompany.Exec("INSERT INTO OUSR VALUES ('" & u.Split("="c)(0) & "', '" & u.Split("="c)(1) & "')")
        Next
        If pExpire.HasValue Then TestCompany.Exec("INSERT INTO ""@IXVINOR_LIC"" VALUES ('1', 'L37-App', '" & SBOTools.SBOapp.Company.InstallationId & "', " & pNbUsers & ", '" & pExpire.Value.ToString("yyyyMMdd") & "', '', 'bm90IGEgc2lnbmF0dXJl')")
        Console.SetOut(Sortie)
    End Sub

    <Fact> Sub CheckLicense_EmptyWithoutLicence_CorruptedWhenTheSignatureDoesNotVerify()
        Societe("SBOLIC")
        Assert.True(SBOTools.UDFExists("@IXVINOR_Lic", "Signature") And SBOTools.UDFExists("OUSR", "IXVINOR_LicL37_App"))
        Dim Modif As Boolean
        LicenseLib.CheckInstall(Modif)
        Assert.False(Modif)
        Assert.Equal(St.Empty, LicenseLib.CheckLicense())
        ' Right installation number, expiry and users: the signature is checked first.
        TestCompany.Exec("INSERT INTO ""@IXVINOR_LIC"" VALUES ('1', 'L37_App', '', 5, '" & Now.AddYears(1).ToString("yyyyMMdd") & "', '', 'bm90IGEgc2lnbmF0dXJl')",
                         "INSERT INTO OUSR VALUES ('manager', 'Y')")
        Assert.Equal(St.Corrupted, LicenseLib.CheckLicense())
        Assert.Equal(5, LicenseLib.NbUsers)
        ' From the registry (a service): same rule.
        ObsaTix.Objets.GlobalSaveSetting("L37-App", "Licence", "Signature", "bm90IGEgc2lnbmF0dXJl")
        Try
            Assert.Equal(St.Corrupted, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre))
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\L37-App")
        End Try
        Assert.Equal(St.Empty, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre))
    End Sub

    ' A company named TEST passes on a signature that does not verify and skips the installation
    ' number; expiry and users are still checked.
    <Fact> Sub CheckLicense_TestCompany_StillChecksExpiryAndUsers()
        Societe("SBOTEST1", Now.AddDays(-3))
        SBOTools.SBOapp.Company.InstallationId = "999"
        Assert.Equal(St.Expired, LicenseLib.CheckLicense())
        Assert.Contains("Base de TEST détectée", Sortie.ToString)

        ' SUPPORT is not counted; the user "manager" has no licence.
        Societe("SBOTEST2", Now.AddDays(5), 1, "SUPPORT=Y u1=Y manager=N")
        Assert.Equal(St.InvalidUser, LicenseLib.CheckLicense())
        Assert.Contains("va expirer dans 5 jours", Sortie.ToString)

        Societe("SBOTEST3", Now.AddDays(30), 1, "u1=Y u2=Y manager=Y")
        Assert.Equal(St.TooManyUsers, LicenseLib.CheckLicense())
    End Sub

    ' A licence file whose signature does not verify.
    Private Function Fichier() As String
        Fichier = Path.GetTempFileName
        File.WriteAllText(Fichier, "*" & vbCrLf & vbCrLf & "L37-App" & vbCrLf & "99" & vbCrLf & "01/01/2099 00:00:00" & vbCrLf & vbCrLf & "sign=bm90IGEgc2lnbmF0dXJl")
    End Function

    <Fact> Sub ShowFrmLicense_ButtonsRunTheirHandlers()
        Societe("SBOLICUI")
        Assert.Equal(St.Empty, LicenseLib.CheckLicense())
        LicenseLib.ShowFrmLicense()
        Dim f = SBOTools.SBOforms.ActiveForm, Lic = Fichier(), Bulle As String = ""
        Assert.Equal("IXVINOR_Licence", f.TypeEx)
        Assert.Equal("Licence absente", f.Items.Item("lStatus").Specific.Caption)
        Assert.Equal("SBOLICUI", f.Items.Item("lSociete").Specific.Caption)
        ' Browse: the bubble shows while the file dialog is open; the file is picked in the dialog.
        Dim T As New Timer With {.Interval = 100}
        AddHandler T.Tick,
            Sub()
                Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.GetType.Name = "DialogForm")
                If d Is Nothing Then Return
                T.Stop()
                Bulle = String.Join(" ", Application.OpenForms.OfType(Of Form).Where(Function(x) x IsNot d).Select(Function(x) x.GetType.Name & " " & x.Opacity * 255))
                d.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "").Text = Lic
                d.Controls.OfType(Of Button).First(Function(c) c.Text = "Open").PerformClick()
            End Sub
        T.Start()
        f.Items.Item("bParcourir").Click()
        Assert.Equal("frmMessageBulle 128", Bulle)
        Assert.Equal(Lic, f.Items.Item("tLicFile").Specific.Value)
        Dim Chrono = Stopwatch.StartNew
        For Each a In {"tLicNumber=12345", "bActiver", "tLicNumber=0123456789abcdef0123456789abcdef", "bActiver", "bImporter",
                       "tEmailDmd=x", "bDemande", "tEmailDmd=x@y.fr", "bDemande", "tEMailDemo=x@y.fr", "bDemo"}
            If a.Contains("=") Then f.Items.Item(a.Split("="c)(0)).Specific.Value = a.Substring(a.IndexOf("=") + 1) Else f.Items.Item(a).Click()
        Next
        Assert.InRange(Chrono.Elapsed.TotalSeconds, 0, 5)
        Dim L = Sortie.ToString.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"Numéro de licence invalide", "Invalid license data", "Adresse email incorrecte.",
                      "Un exception s'est produite lors de la demande : " & L(1), "Une exception s'est produite lors de la demande : " & L(1)}, L.Where(Function(x, i) i <> 1))
        Assert.NotEqual("Numéro de licence invalide", L(1))
        Assert.Equal("Licence absente", f.Items.Item("lStatus").Specific.Caption)
        ' The bubble fades out and closes.
        Do While Application.OpenForms.Count > 0 AndAlso Chrono.Elapsed.TotalSeconds < 10
            Application.DoEvents()
        Loop
        Assert.Empty(Application.OpenForms)
    End Sub

    ' After an import, the form shows the status that VerifieImport checked: the refresh must
    ' come after it. The import itself cannot succeed here (no signature verifies), so the order
    ' of the calls is read from the built handlers.
    <Fact> Sub ActivateAndImport_RefreshTheFormAfterVerifieImport()
        For Each m In {"bValider_Click", "bImporter_Click"}
            Dim mi = GetType(LicenseLib).GetMethod(m, BindingFlags.NonPublic Or BindingFlags.Static)
            Dim il = mi.GetMethodBody.GetILAsByteArray, Appels As New List(Of String)
            For i = 0 To il.Length - 5
                If il(i) = &H28 Then
                    Try
                        Appels.Add(mi.Module.ResolveMethod(BitConverter.ToInt32(il, i + 1)).Name)
                    Catch
                    End Try
                End If
            Next
            Assert.InRange(Appels.IndexOf("VerifieImport"), 0, Appels.IndexOf("FrmLicense_Refresh") - 1)
        Next
    End Sub

    <Fact> Sub ShowWindowsFrmLicense_ButtonsRunTheirHandlers()
        Societe("SBOLICSERV")
        Assert.Equal(St.Empty, LicenseLib.CheckLicense(LicenseLib.en_StorageType.Registre))
        Dim Vu As New List(Of String)
        Dim T As New Timer With {.Interval = 200}
        AddHandler T.Tick,
            Sub()
                T.Stop()
                Dim f = Application.OpenForms(Application.OpenForms.Count - 1)
                Try
                    Vu.Add(f.GetType.Name & " " & f.Visible & " " & f.Controls("lInfos").Text)
                    For Each a In {"tLicNumber=12345", "bActiver", "tLicNumber=0123456789abcdef0123456789abcdef", "bActiver",
                                   "tLicFile=" & Fichier(), "bImporter", "tEMail=x", "bDemande", "tEMail=x@y.fr", "bDemande", "bDemo"}
                        If a.Contains("=") Then
                            f.Controls(a.Split("="c)(0)).Text = a.Substring(a.IndexOf("=") + 1)
                        Else
                            CType(f.Controls(a), Button).PerformClick()
                            Vu.Add(f.Controls("lMessage").Text)
                        End If
                    Next
                Finally
                    f.Close()
                End Try
            End Sub
        T.Start()
        Dim Chrono = Stopwatch.StartNew
        LicenseLib.ShowWindowsFrmLicense()
        Assert.InRange(Chrono.Elapsed.TotalSeconds, 0, 5)
        Assert.Equal(7, Vu.Count)
        Assert.Matches("^FrmLicServ True .*Statut : Licence absente$", Vu(0).Replace(vbCrLf, " "))
        Assert.Equal("Numéro de licence invalide", Vu(1))
        Assert.NotEqual("", Vu(2))
        Assert.Equal({"Invalid license data", "Adresse email incorrecte.", Vu(2), Vu(2)}, Vu.Skip(3))
    End Sub
End Class
