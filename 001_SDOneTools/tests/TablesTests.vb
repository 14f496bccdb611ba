' Expense lines, entry options, working hours, attachment code: the job file's side tables.
Public Class TablesTests
    ''' <summary>The rows as "Code Name columns...", separated by ';'.</summary>
    Private Function Rows(pTable As String, pColumns As String) As String
        ' For example, Rows("T", "U_A") runs SELECT group_concat("Code" || ' ' || "Name" || ' ' ||
        ' "U_A", ';') FROM "T".
        Return Sel($"SELECT group_concat({String.Join(" || ' ' || ", ("Code Name " & pColumns).Split.Select(Function(c) """" & c & """"))}, ';') FROM ""{pTable}""")
    End Function

    <Fact> Sub Frais_InsertedWithTheNextNumericCode_DeletedByDossier()
        NewCompany("FRAIS")
        Exec("CREATE TABLE ""@IXVINOR_FRAIS"" (Code, Name, U_Dossier, U_Date, U_Type, U_Descriptif, U_Prix)")
        ' The apostrophe in the description checks that the insert quotes its text.
        Call New clsFrais With {.Dossier = "D1", .DateFrais = #3/5/2024#, .Type = "KM", .Descriptif = "Trajet l'aller", .Prix = 12.5}.InsertInDB()
        Call New clsFrais With {.Dossier = "D2"}.InsertInDB()
        ' The first row gets code 0, and Name repeats Code. The second row, with no date, gets
        ' today's date, an empty type and description (hence three spaces) and price 0.
        Assert.Equal($"0 0 D1 20240305 KM Trajet l'aller 12.5;1 1 D2 {Today:yyyyMMdd}   0", Rows("@IXVINOR_FRAIS", "U_Dossier U_Date U_Type U_Descriptif U_Prix"))
        ' The next code follows the highest number, not the highest text.
        Exec("INSERT INTO ""@IXVINOR_FRAIS"" (Code, U_Dossier) VALUES ('9', 'D1'), ('10', 'D1')")
        Call New clsFrais With {.Dossier = "D2"}.InsertInDB()
        clsFrais.DeleteForDossier("D1")
        ' With codes 0, 1, 9 and 10, the next code is 11, not 10 from the highest text "9".
        ' Deleting D1 removes 0, 9 and 10, which leaves 1 and 11.
        Assert.Equal("1,11", Sel("SELECT group_concat(Code) FROM ""@IXVINOR_FRAIS"""))
    End Sub

    <Fact> Sub OptSaisie_InsertedWithTheNextCode_AllDeleted()
        NewCompany("OPTS")
        Exec("CREATE TABLE ""@IXVINOR_OPTSAISIE"" (Code, Name, U_FieldId, U_Description, U_IsDisplayed)")
        Call New clsOptSaisie("X", "CardCode", "Client", True).InsertToDB()
        Call New clsOptSaisie("X", "Contact", "Contact", False).InsertToDB()
        ' True is stored as Y and False as N. The first argument "X" shows up in none of the
        ' columns read.
        Assert.Equal("0 0 CardCode Client Y;1 1 Contact Contact N", Rows("@IXVINOR_OPTSAISIE", "U_FieldId U_Description U_IsDisplayed"))
        clsOptSaisie.DeleteAll()
        Assert.Equal("0", Sel("SELECT COUNT(*) FROM ""@IXVINOR_OPTSAISIE"""))
    End Sub

    <Fact> Sub ParamHoraires_CountAndTheHoursOfADay()
        NewCompany("HORAIRES")
        Exec("CREATE TABLE ""@IXVINOR_PARAMHORAIRES"" (Code, Name, U_Jour, U_HeureDebut INTEGER, U_HeureFin INTEGER, U_Trajet REAL, U_Pause REAL, U_Effectif REAL)")
        Assert.Equal(0, clsParamHoraires.Count)
        Exec("INSERT INTO ""@IXVINOR_PARAMHORAIRES"" VALUES ('1', 'Lundi', 'Lun', 800, 1700, 0.5, 1, 7.5), ('2', 'Mardi', 'Mar', 900, 1800, 0, 1, 8)")
        ' Tuesday is looked up as U_Jour "Mar".
        Dim h As New clsParamHoraires(DayOfWeek.Tuesday)
        Assert.Equal((2, "2", "Mar", 900, 1800, 0.0, 1.0, 8.0), (clsParamHoraires.Count, h.Code, h.Jour, h.HeureDebut, h.HeureFin, h.Trajet, h.Pause, h.Effectif))
        Dim Sunday As New clsParamHoraires(DayOfWeek.Sunday)
        ' Sunday has no row, so only Jour "Dim" is set, and Code and HeureDebut keep their
        ' defaults.
        Assert.Equal(("Dim", Nothing, 0), (Sunday.Jour, Sunday.Code, Sunday.HeureDebut))
        ' Days 1 to 6 give Lun to Sam, and 9 gives an empty string, which is the trailing space.
        Assert.Equal("Lun Mar Mer Jeu Ven Sam ", String.Join(" ", {1, 2, 3, 4, 5, 6, 9}.Select(Function(d) clsParamHoraires.GetStrJourForParamsHoraires(d))))
    End Sub

    <Fact> Sub DossierPJ_NextCodeFollowsTheHighestNumber()
        NewCompany("PJ")
        Exec("CREATE TABLE ""@IXVINOR_DOSSIER_PJ"" (Code, Name)")
        ' An empty table starts at 0. Rows '9' and '10' give 11, by numeric order.
        Assert.Equal(0, clsDossierPJ.GetNextCode)
        Exec("INSERT INTO ""@IXVINOR_DOSSIER_PJ"" VALUES ('9', '9'), ('10', '10')")
        Assert.Equal(11, clsDossierPJ.GetNextCode)
    End Sub
End Class
