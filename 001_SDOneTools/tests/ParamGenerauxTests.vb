Imports P = SD_One_Tools.clsParamGeneraux

' The general settings (one row of @IXVINOR_PARAMGENERAUX), read by the add-on and edited in its settings form.
Public Class ParamGenerauxTests
    Private Sub NewParams(pName As String)
        NewCompany(pName)
        ' Each name of the space-separated list becomes a quoted "U_..." column without a type.
        ' Only U_NbNiveau and U_ValoConso are typed.
        Exec("CREATE TABLE ""@IXVINOR_PARAMGENERAUX"" (Code, Name, U_NbNiveau INTEGER, U_ValoConso REAL, " & String.Join(", ",
             "RechercheAv ManDoss CheminRPT ASSVC_RECODZU ASSVCSQL SQLLogin SQLPass SpecRegrZU SpecRegrName SpecRegrSQL SpecRegrActif RepScan SerieModele ASSVC_BLKLID ASSVC_AUTOTYPE ASSVC_RECOD ASSVC_RECODSQL AchSto Frais ActClot ActCour CtrVente MessH2L MargeISupN MargeISupR MargeISupA DefaultReg TimeRegr".Split.Select(Function(c) """U_" & c & """")) & ")")
    End Sub

    <Fact> Sub SettingsForm_DefaultRowThenLoadedAndSaved()
        NewParams("PARAMS")
        Environment.SetEnvironmentVariable("B1STUB_SERVER", Dir)
        Environment.SetEnvironmentVariable("B1STUB_COMPANYDB", "PARAMS")
        ' The environment variables point SBOTools.Connect at this company's folder. SBOapp and
        ' SBOforms below need that connection.
        Assert.True(SBOTools.Connect(), SBOTools.LastErrorString)
        Dim Uds = "MessH2L CtrVente RepScan ValAchSto ValFrais ValActClot ValActCour RegMethod TimeMarge RegrActiv RegrName RegrZU RegrSQL BlqPrspct UpdType UpdCode SQLRecod ZURecod ASSVCSQL MargeISupA MargeISupN MargeISupR RechAv CheminRpt NbNiv ValConso ManDoss SerieModel"
        ' Form PG gets one user data source of type 9, size 254, for each name in Uds, plus an
        ' item bound to NbNiv.
        SBOTools.SBOapp.LoadBatchActions(<Application><forms><action type="add"><form uid="PG">
            <datasources><userdatasources><action type="add"><%= From u In Uds.Split Select <datasource uid=<%= u %> type="9" size="254"/> %></action></userdatasources></datasources>
            <items><action type="add"><item uid="tNbNiv" type="16"><specific><databind databound="1" table="" alias="NbNiv"/></specific></item></action></items>
            </form></action></forms></Application>.ToString)
        Dim ds = SBOTools.SBOforms.Item("PG").DataSources.UserDataSources
        P.LoadDataInFormDataSource("PG")
        ' On an empty table the first load inserts a default row. Code and Name are 1, MessH2L is
        ' Y, RechercheAv is N and NbNiveau is 1, which gives "11YN1". The form's data sources stay
        ' empty on that call.
        Assert.Equal(("11YN1", ""), (Sel("SELECT Code || Name || U_MessH2L || U_RechercheAv || U_NbNiveau FROM ""@IXVINOR_PARAMGENERAUX"""), ds.Item("MessH2L").ValueEx))
        P.LoadDataInFormDataSource("PG")
        ' The second load copies the row into the form, with the Y/N fields as Y or N and the
        ' level as text.
        Assert.Equal(("Y", "N", "1"), (ds.Item("MessH2L").ValueEx, ds.Item("ValAchSto").ValueEx, ds.Item("NbNiv").ValueEx))
        ' NbNiv is typed as "3 niveaux" and is read back as level 3.
        ds.Item("RechAv").ValueEx = "Y" : ds.Item("NbNiv").ValueEx = "3 niveaux" : ds.Item("ValConso").ValueEx = "1.5"
        ' The report path holds an apostrophe, so the save must quote it in SQL.
        ds.Item("ManDoss").ValueEx = "Y" : ds.Item("ValAchSto").ValueEx = "Y" : ds.Item("CheminRpt").ValueEx = "C:\Rpt's"
        P.UpdateWithFormData("PG")
        ' After the save, the shared properties read back the new values, and U_ValoConso holds
        ' 1.5.
        Assert.Equal((3, True, "C:\Rpt's", True, True, "1.5"), (P.NbNiveau, P.isManualDossier, P.CheminRPT, P.DossiersParams.AchSto, P.MessageDossierHeaderToLines, Sel("SELECT U_ValoConso FROM ""@IXVINOR_PARAMGENERAUX""")))
    End Sub

    <Fact> Sub Reads_FollowTheirFlags()
        NewParams("READS")
        ' With no row, the level is -1 and no group of settings is defined.
        Assert.Equal((-1, False, False), (P.NbNiveau, P.DossiersParams.isDefined, P.AssistantValidationCommandeParams.isDefined))
        Exec("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (Code, U_NbNiveau, U_SpecRegrZU, U_RepScan, U_ASSVCSQL, U_MargeISupN, U_ASSVC_BLKLID, U_ASSVC_AUTOTYPE, U_ASSVC_RECOD, U_ASSVC_RECODSQL) " &
             "VALUES ('1', 4, 'Z', '', '', '10', 'Y', 'Y', 'N', 'SELECT 1')")
        ' While their flags are off, the values stay unread: NbNiveau stays -1 although the row
        ' holds 4, SpecRegrZU is empty although it holds Z, and the margin settings are undefined.
        Assert.Equal((-1, "", "", "", False), (P.NbNiveau, P.SpecRegrZU, P.RepScan, P.ASSVCSQL, P.MargeDossierParams.isDefined))
        Dim a = P.AssistantValidationCommandeParams
        ' Only the automatic type update (U_ASSVC_AUTOTYPE) is on: the partner is retyped, not recoded.
        Assert.Equal((True, True, False, True, "SELECT 1"), (a.isDefined, a.Bloque_commande_prospect, a.Recode_prospect, a.Retype_prospect, a.Recode_prospect_SQL))
        Exec("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET U_RechercheAv = 'Y', U_SpecRegrActif = 'Y', U_RepScan = '\\srv', U_ASSVCSQL = 'SELECT 2', U_MargeISupA = 'Y'")
        ' Once the flags are set, the stored values come back, and the margin settings read
        ' MargeISupN as 10.
        Assert.Equal((4, "Z", "\\srv", "SELECT 2", "10"), (P.NbNiveau, P.SpecRegrZU, P.RepScan, P.ASSVCSQL, P.MargeDossierParams.MargeISupN))
    End Sub

    <Fact> Sub SQLConnection_PasswordStoredCryptedReadDecrypted()
        NewParams("SQLCNX")
        Exec("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (Code) VALUES ('1')")
        ' SQLParams is Friend: read through reflection.
        Dim SQLParams = Function() GetType(P).GetProperty("SQLParams", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Assert.Null(SQLParams().Login)
        ' The stored password must not contain the plain text, and its apostrophe also checks the
        ' SQL quoting.
        P.UpdateSQLConnection("sa", "p'ss")
        Assert.DoesNotContain("p'ss", Sel("SELECT U_SQLPass FROM ""@IXVINOR_PARAMGENERAUX"""))
        ' SQLParams gives back the login and the decrypted password.
        Assert.Equal(("sa", "p'ss"), (CStr(SQLParams().Login), CStr(SQLParams().Password)))
    End Sub
End Class
