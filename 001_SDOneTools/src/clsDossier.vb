' Represents one row of the "@IXVINOR_DOSSIER" user table in SAP Business One and moves it between
' memory and the database. Fixed columns map to public fields. Any further user-defined columns
' are found at run time from the CUFD field definitions by GetListOfZuDossier and are kept in the
' userfields dictionary, keyed "U_" plus the field alias. Either constructor builds that
' dictionary. Add or Update later turn the fields and the dictionary into one INSERT or UPDATE
' string through ToInsertStatement or ToUpdateStatement. Shared helpers read or change single
' columns directly by dossier Code without loading an object.
Imports ObsaTix.Objets
Imports LorriNo.SBOTools
Imports IXVINOR_GeneralServiceSettings.SettingsDossiers

''' =====================================================================
''' <summary>
''' Classe objet/dossier
''' </summary>
''' =====================================================================
Public Class clsDossier

    ''' <summary>
    ''' Table SBO/B1 associée
    ''' </summary>
    ''' <remarks></remarks>
    Const TableName As String = "@IXVINOR_DOSSIER"
    Const TableNameForSQL As String = """@IXVINOR_DOSSIER"""

    ''' <summary>
    ''' Structure des colonnes "Champs-Utilisateur" de la table SBO/B1
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ZuDossier
        Dim Name As String
        Dim DESCR As String
        Dim POSX As Integer
        Dim TypeID As String
        Dim SizeID As Integer
        Dim RTable As String
        Dim EditType As String
        Dim DisplayType As String
        Dim IsReadOnly As String
        Dim NotNull As String
        Dim Dflt As String
    End Structure

    Public Code As String = ""
    ''' <summary>
    ''' Private, so only Add, which copies Code into it, and the loading constructor ever set it.
    ''' </summary>
    Private Name As String = ""
    Public Libelle As String = ""
    Public CardCode As String = ""
    Public CardName As String = ""
    Public Descriptif As String = ""
    Public Status As String = ""
    ''' <summary>
    ''' Date fields left at their default are stored as Null, because ValidDate2SQL writes only
    ''' years after 1950.
    ''' </summary>
    Public DateDebut As Date
    Public DateFin As Date
    Public CodeProjet As String = ""
    Public CodeAdresse As String = ""
    Public Adresse As String = ""
    ''' <summary>
    ''' These three hold numeric codes and start at -10 until they are set or loaded from the row;
    ''' the insert and update builders write them as quoted strings.
    ''' </summary>
    Public Commercial As Integer = -10
    Public Responsable As Integer = -10
    Public Service As Integer = -10
    Public Retenue As Double
    Public DateRetenue As Date
    Public TypeDossier As String = ""

    ' MAJ #11350 #Creation Dossier sans demande de confirmation Type OP
    Public ContactCode As String = ""
    ' --- End of modif #11350

    Public Contact As String = ""
    Public FraisInt As String = String.Empty
    Public ActEnCour As String = String.Empty
    Public ActClot As String = String.Empty
    Public AchSto As String = String.Empty


    Public CreateUser As String = ""
    Public CreateDate As Date
    Public UpdateUser As String = ""
    Public UpdateDate As Date

    ''' <summary>
    ''' Pour collecter les champs utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Public userfields As Dictionary(Of String, Object)

    Private Const strWhereClause As String = " WHERE "
    Private Const strReqToGrid As String = "SELECT T0.""Code"" AS ""Dossier"", T0.""Name"" AS ""Nom"", T0.""U_Libelle"" AS ""Libelle"", T0.""U_CardCode"" AS ""Partenaire"", T0.""U_Status"" AS ""Statut"", T0.""U_CodeProjet"" AS ""Code Projet"" FROM ""@IXVINOR_DOSSIER"" T0"

    ''' <summary>
    ''' Liste de toutes les colonnes SBO-B1 de la table (Hors colonnes systèmes)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property FieldNameList As String
        Get
            ' Names are upper-case and single-quoted so the list drops straight into the SQL IN
            ' clause of GetListOfZuDossier, which compares them with Upper of each alias; these
            ' columns are mapped to named fields and kept out of userfields.
            Return "'LIBELLE','CARDCODE','CONTACTCODE','CONTACT','DESCRIPTIF','STATUS','DATEDEBUT','DATEFIN','CODEPROJET', " &
                   "'CODEADRESSE','ADRESSE','COMMERCIAL','RESPONSABLE','SERVICE','RETENUE','DATERETENUE','TYPEDOSSIER','CONTACTCODE', " &
                   "'CREATEDATE','CREATEUSER','UPDATEDATE','UPDATEUSER','FRAISINT','ACTENCOUR','ACTCLOT','ACHSTO'"
        End Get
    End Property

    ''' ------------------------------------------------------------ 
    ''' <summary>
    ''' '''    Initilaisation d'un objet dossier
    ''' </summary>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------ 
    Sub New()

        ' Keys run from 0 to Count-1 in U_PosX order, so the loop can index the dictionary by
        ' position.
        Dim dicZU As Dictionary(Of Integer, ZuDossier) = GetListOfZuDossier()


        userfields = New Dictionary(Of String, Object)
        For i = 0 To dicZU.Count - 1
            Dim colname As String = dicZU(i).Name
            ' Mandatory fields start with their CUFD default, so an Add without further input
            ' still supplies a value; for example, a mandatory field with default "N" gives "N"
            ' under its "U_" key.
            If dicZU(i).NotNull = "Y" Then userfields.Add("U_" & colname, dicZU(i).Dflt) Else userfields.Add("U_" & colname, Nothing)
        Next

    End Sub

    ''' ------------------------------------------------------------ 
    ''' <summary>
    ''' Initilisation d'un objet dossier et peuplement via la BDD
    ''' </summary>
    ''' <param name="pCodeDossier"></param>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------ 
    Sub New(ByVal pCodeDossier As String)

        ' Loads every column of the row whose Code matches and throws when no row exists; isExists
        ' tests for the row without an exception.
        Dim RsDossier As SAPbobsCOM.Recordset
        RsDossier = clsSDOne.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        RsDossier.DoQuery($"SELECT * FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '{StrClean(pCodeDossier)}'")


        If RsDossier.EoF Then Throw New Exception($"Le dossier {pCodeDossier} n'a pas été trouvé")

        With Me

            .Code = pCodeDossier
            .Name = RsDossier.Fields.Item("Name").Value
            .Libelle = RsDossier.Fields.Item("U_Libelle").Value
            .CardCode = RsDossier.Fields.Item("U_CardCode").Value
            .Descriptif = RsDossier.Fields.Item("U_Descriptif").Value
            .Status = RsDossier.Fields.Item("U_Status").Value
            .DateDebut = RsDossier.Fields.Item("U_DateDebut").Value
            .DateFin = RsDossier.Fields.Item("U_DateFin").Value
            .CodeProjet = RsDossier.Fields.Item("U_CodeProjet").Value
            .CodeAdresse = RsDossier.Fields.Item("U_CodeAdresse").Value
            .Adresse = RsDossier.Fields.Item("U_Adresse").Value
            .Commercial = RsDossier.Fields.Item("U_Commercial").Value
            .Responsable = RsDossier.Fields.Item("U_Responsable").Value
            .Service = RsDossier.Fields.Item("U_Service").Value
            .TypeDossier = RsDossier.Fields("U_TypeDossier").Value
            .Retenue = RsDossier.Fields("U_Retenue").Value
            .DateRetenue = RsDossier.Fields("U_DateRetenue").Value
            ' The partner name is not stored in the dossier row; it is read from OCRD, the
            ' business partner table, by CardCode.
            .CardName = GetSelect($"SELECT ""CardName"" from OCRD Where ""CardCode""='{StrClean(.CardCode)}'")
            ' Contact is read first because the ContactCode lookup below uses it. That lookup
            ' searches OCPR for this partner. It matches the stored U_ContactCode against
            ' CntctCode as text. Only when the stored code is empty does it fall back to the
            ' contact whose Name equals Contact. For example, a stored code of 12 matches contact
            ' 12 of the partner.
            .Contact = RsDossier.Fields.Item("U_Contact").Value
            ' MAJ #11350 #Creation Dossier sans demande de confirmation Type OP
            .ContactCode = GetSelect($"select ""CntctCode""  FROM OCPR where ""CardCode""='{StrClean(.CardCode)}' and (Cast(""CntctCode"" as varchar(10))='{StrClean(RsDossier.Fields.Item("U_ContactCode").Value)}' or (""Name""='{StrClean(.Contact)}' and '{StrClean(RsDossier.Fields.Item("U_ContactCode").Value)}'=''))")
            ' --- End of modif #11350
            .FraisInt = RsDossier.Fields("U_FraisInt").Value
            .ActEnCour = RsDossier.Fields("U_ActEnCour").Value
            .ActClot = RsDossier.Fields("U_ActClot").Value
            .AchSto = RsDossier.Fields("U_AchSto").Value
            .CreateUser = RsDossier.Fields.Item("U_CreateUser").Value
            .CreateDate = RsDossier.Fields.Item("U_CreateDate").Value
            .UpdateUser = RsDossier.Fields.Item("U_UpdateUser").Value
            .UpdateDate = RsDossier.Fields.Item("U_UpdateDate").Value


            ' Rebuilt from the current field definitions and filled from the same row, so each
            ' listed field must exist as a column of the loaded row.
            Dim dicZU As Dictionary(Of Integer, ZuDossier) = GetListOfZuDossier()

            userfields = New Dictionary(Of String, Object)
            For i = 0 To dicZU.Count - 1
                Dim colname As String = dicZU(i).Name
                userfields.Add("U_" & colname, RsDossier.Fields.Item("U_" & colname).Value)
            Next

        End With

    End Sub

#Region "Private Methodes"

    ''' <summary>
    ''' Uses year 1950 as the threshold: an unset Date (year 1) or any earlier year becomes the bare
    ''' SQL Null, and any later year becomes Date2SQL's text in single quotes.
    ''' </summary>
    Private Function ValidDate2SQL(ByVal pdate As Date) As String

        If pdate.Year > 1950 Then
            Return $"'{Date2SQL(pdate)}'"
        End If
        Return "Null"

    End Function

    ''' <summary>
    ''' Builds the column list and the values list side by side, so the n-th column always lines up
    ''' with the n-th value. Text goes through StrClean inside quotes, Retenue through ValClean
    ''' unquoted, and dates through ValidDate2SQL.
    ''' </summary>
    Private Function ToInsertStatement() As String

        Dim sqlInsert As String = "INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", "
        Dim sqlValues As String = "Values ('" & StrClean(Code) & "', "

        sqlInsert &= """Name"", "
        sqlValues &= "'" & StrClean(Name) & "', "

        sqlInsert &= """U_Libelle"", "
        sqlValues &= "'" & StrClean(Libelle) & "', "

        sqlInsert &= """U_CardCode"", "
        sqlValues &= "'" & StrClean(CardCode) & "', "

        sqlInsert &= """U_Contact"", "
        sqlValues &= "'" & StrClean(Contact) & "', "

        sqlInsert &= """U_ContactCode"", "
        sqlValues &= "'" & StrClean(ContactCode) & "', "

        sqlInsert &= """U_Descriptif"", "
        sqlValues &= "'" & StrClean(Descriptif) & "', "

        sqlInsert &= """U_Status"", "
        sqlValues &= "'" & StrClean(Status) & "', "

        sqlInsert &= """U_DateDebut"", "
        sqlValues &= ValidDate2SQL(DateDebut) & ", "

        sqlInsert &= """U_DateFin"", "
        sqlValues &= ValidDate2SQL(DateFin) & ", "

        sqlInsert &= """U_CodeProjet"", "
        sqlValues &= "'" & StrClean(CodeProjet) & "', "

        sqlInsert &= """U_CodeAdresse"", "
        sqlValues &= "'" & StrClean(CodeAdresse) & "', "

        sqlInsert &= """U_Adresse"", "
        sqlValues &= "'" & StrClean(Adresse) & "', "

        sqlInsert &= """U_Commercial"", "
        sqlValues &= "'" & StrClean(Commercial) & "', "

        sqlInsert &= """U_Responsable"", "
        sqlValues &= "'" & StrClean(Responsable) & "', "

        sqlInsert &= """U_Service"", "
        sqlValues &= "'" & StrClean(Service) & "', "

        sqlInsert &= """U_Retenue"", "
        sqlValues &= ValClean(Retenue) & ", "

        sqlInsert &= """U_DateRetenue"", "
        sqlValues &= ValidDate2SQL(DateRetenue) & ", "

        sqlInsert &= """U_TypeDossier"", "
        sqlValues &= "'" & StrClean(TypeDossier) & "', "

        sqlInsert &= """U_FraisInt"", "
        sqlValues &= "'" & StrClean(FraisInt) & "', "

        sqlInsert &= """U_ActEnCour"", "
        sqlValues &= "'" & StrClean(ActEnCour) & "', "

        sqlInsert &= """U_ActClot"", "
        sqlValues &= "'" & StrClean(ActClot) & "', "

        sqlInsert &= """U_AchSto"", "
        sqlValues &= "'" & StrClean(AchSto) & "', "

        sqlInsert &= """U_CreateDate"", "
        sqlValues &= ValidDate2SQL(CreateDate) & ", "

        sqlInsert &= """U_CreateUser"", "
        sqlValues &= "'" & StrClean(CreateUser) & "', "

        sqlInsert &= """U_UpdateDate"", "
        sqlValues &= ValidDate2SQL(UpdateDate) & ", "

        ' The last fixed column has no trailing comma, so each extra column below is prefixed with
        ' one, and an object with no extra fields still yields a well-formed list.
        sqlInsert &= """U_UpdateUser"" "
        sqlValues &= "'" & StrClean(UpdateUser) & "' "

        Dim dicZU As Dictionary(Of Integer, ZuDossier) = GetListOfZuDossier()

        For i = 0 To dicZU.Count - 1
            Dim colname As String = dicZU(i).Name
            sqlInsert &= ",""U_" & colname & """ "
            ' A field holding Nothing becomes null. Otherwise TypeID picks the format: D as a
            ' date, B and N as unquoted ValClean values, A and M as quoted StrClean text. For a
            ' type N field "U_X" holding 3, this appends ,"U_X" to the columns and "," &
            ' ValClean(3) to the values.
            If userfields("U_" & colname) <> Nothing Then
                Select Case dicZU(i).TypeID
                    Case "D" : sqlValues &= "," & ValidDate2SQL(userfields("U_" & colname))
                    Case "B" : sqlValues &= "," & ValClean(userfields("U_" & colname)) & " "
                    Case "A" : sqlValues &= ",'" & StrClean(userfields("U_" & colname)) & "' "
                    Case "M" : sqlValues &= ",'" & StrClean(userfields("U_" & colname)) & "' "
                    Case "N" : sqlValues &= "," & ValClean(userfields("U_" & colname)) & " "
                End Select
            Else
                sqlValues &= ", null "
            End If

        Next

        ' Closes both parentheses and joins the two lists into INSERT INTO ... (... ,"U_X" )
        ' Values (... ,value ).
        ToInsertStatement = sqlInsert & ") " & sqlValues & ")"

    End Function


    ''' <summary>
    ''' Sets every fixed column except Code and Name, which identify the row, then each extra field,
    ''' and limits the change to the row whose Code equals this object's Code.
    ''' </summary>
    Private Function ToUpdateStatement() As String

        Dim sqlUpdate As String = "UPDATE ""@IXVINOR_DOSSIER"" SET "

        sqlUpdate &= """U_Libelle"" = '" & StrClean(Libelle) & "', "
        sqlUpdate &= """U_CardCode"" = '" & StrClean(CardCode) & "', "
        sqlUpdate &= """U_Contact""='" & StrClean(Contact) & "', "
        sqlUpdate &= """U_ContactCode""='" & StrClean(ContactCode) & "', "
        sqlUpdate &= """U_Descriptif"" ='" & StrClean(Descriptif) & "', "
        sqlUpdate &= """U_Status"" ='" & StrClean(Status) & "', "
        sqlUpdate &= """U_DateDebut""= " & ValidDate2SQL(DateDebut) & ", "
        sqlUpdate &= """U_DateFin""=" & ValidDate2SQL(DateFin) & ", "
        sqlUpdate &= """U_CodeProjet""='" & StrClean(CodeProjet) & "', "
        sqlUpdate &= """U_CodeAdresse"" ='" & StrClean(CodeAdresse) & "', "
        sqlUpdate &= """U_Adresse""='" & StrClean(Adresse) & "', "
        sqlUpdate &= """U_Commercial""='" & StrClean(Commercial) & "', "
        sqlUpdate &= """U_Responsable""='" & StrClean(Responsable) & "', "
        sqlUpdate &= """U_Service""='" & StrClean(Service) & "', "
        sqlUpdate &= """U_Retenue""=" & ValClean(Retenue) & ", "
        sqlUpdate &= """U_DateRetenue""=" & ValidDate2SQL(DateRetenue) & ", "
        sqlUpdate &= """U_TypeDossier""='" & StrClean(TypeDossier) & "', "

        sqlUpdate &= """U_FraisInt""='" & StrClean(FraisInt) & "', "
        sqlUpdate &= """U_ActClot""='" & StrClean(ActClot) & "', "
        sqlUpdate &= """U_AchSto""='" & StrClean(AchSto) & "', "
        sqlUpdate &= """U_ActEnCour""='" & StrClean(ActEnCour) & "', "

        sqlUpdate &= """U_CreateDate""=" & ValidDate2SQL(CreateDate) & ", "
        sqlUpdate &= """U_CreateUser""='" & StrClean(CreateUser) & "', "
        sqlUpdate &= """U_UpdateDate""=" & ValidDate2SQL(UpdateDate) & ", "
        sqlUpdate &= """U_UpdateUser""='" & StrClean(UpdateUser) & "' "

        Dim dicZU As Dictionary(Of Integer, ZuDossier) = GetListOfZuDossier()

        For i = 0 To dicZU.Count - 1
            Dim colname As String = dicZU(i).Name
            sqlUpdate &= ",""U_" & colname & """= "
            ' Same null and TypeID rules as the insert, except that type N values are wrapped in
            ' quotes here.
            If userfields("U_" & colname) <> Nothing Then
                Select Case dicZU(i).TypeID
                    Case "D" : sqlUpdate &= ValidDate2SQL(userfields("U_" & colname))
                    Case "B" : sqlUpdate &= ValClean(userfields("U_" & colname)) & " "
                    Case "A" : sqlUpdate &= "'" & StrClean(userfields("U_" & colname)) & "' "
                    Case "M" : sqlUpdate &= "'" & StrClean(userfields("U_" & colname)) & "' "
                    Case "N" : sqlUpdate &= "'" & ValClean(userfields("U_" & colname)) & "' "
                End Select
            Else
                sqlUpdate &= " null "
            End If
        Next
        ToUpdateStatement = sqlUpdate & " WHERE ""Code""='" & StrClean(Code) & "'"

    End Function

#End Region

#Region "Select & Update"

    ''' <summary>
    ''' Single-value lookups by Code through GetSelect, without loading the whole object.
    ''' </summary>
    Public Shared Function GetLibelle(pDossierCode As String) As String

        Return GetSelect($"SELECT ""U_Libelle"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '{StrClean(pDossierCode)}'")

    End Function

    Public Shared Function GetTypeDossier(pDossierCode As String) As String

        Return GetSelect($"SELECT ""U_TypeDossier"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '{StrClean(pDossierCode)}'")

    End Function

    ''' <summary>
    ''' Copies the contact of the sales quotation with the given DocEntry from OQUT into the
    ''' dossier; NULLIF stores null instead of 0 when the quotation's CntctCode is 0.
    ''' </summary>
    Public Shared Sub UpdateInDBContactWithQUTDocEntry(ByVal pDossierCode As String, ByVal pQUTDocEntry As Integer)

        clsSDOne.ADOcnSBO.Execute($"UPDATE ""@IXVINOR_DOSSIER"" SET ""U_ContactCode"" = NULLIF((SELECT ""CntctCode"" FROM OQUT WHERE ""DocEntry"" = {pQUTDocEntry.ToString}), 0) WHERE ""Code"" = '{StrClean(pDossierCode)}'")

    End Sub

    ''' ------------------------------------------------------------ 
    ''' <summary>
    ''' Rajout d'un update de la date et du user de derniere MAJ
    ''' </summary>
    ''' <param name="pDossierCode"></param>
    ''' <param name="pStatus"></param>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------ 
    Public Shared Sub UpdateInDBStatus(ByVal pDossierCode As String, ByVal pStatus As String, Optional pWithInfoUpdate As Boolean = True)

        Dim MAJ As String = $"UPDATE ""@IXVINOR_DOSSIER"" SET ""U_Status"" = '{StrClean(pStatus)}'"

        ' With pWithInfoUpdate, the same statement also stamps U_UpdateDate and U_UpdateUser with
        ' the current company user. When IsB1HVersion is true, NOW() is used. Otherwise getdate()
        ' is converted to text in style 103 and back, which drops the time part.
        If pWithInfoUpdate Then

            MAJ += (", " & """U_UpdateDate"" = " & IIf(IsB1HVersion, "NOW()", "Convert(Datetime, Convert(nvarchar(20) , getdate(), 103),103)")) &
                   ", ""U_UpdateUser"" = '" & StrClean(clsSDOne.sbocomp.UserName) & "'"

        End If

        MAJ &= $" WHERE ""Code"" = '{StrClean(pDossierCode)}'"
        clsSDOne.ADOcnSBO.Execute(MAJ)

    End Sub

    ''' ------------------------------------------------------------ 
    ''' <summary>
    ''' Remplace le partenaire dans toute la table en cas de rempalcement de carte
    ''' </summary>
    ''' <param name="pOldCardCode"></param>
    ''' <param name="pNewCardCode"></param>
    ''' <remarks></remarks>
    ''' ------------------------------------------------------------ 
    Public Shared Sub ReplaceCardCodeInDB(ByVal pOldCardCode As String, ByVal pNewCardCode As String)

        ' Changes every dossier of the old partner in one statement, leaving U_UpdateDate and
        ' U_UpdateUser untouched.
        clsSDOne.ADOcnSBO.Execute($"UPDATE ""@IXVINOR_DOSSIER"" SET ""U_CardCode"" = '{StrClean(pNewCardCode)}' WHERE ""U_CardCode"" = '{StrClean(pOldCardCode)}'")

    End Sub

    Public Shared Function isExists(ByVal pDossierCode As String) As Boolean
        ' Any non-empty result from GetSelect counts as found.
        Return GetSelect($"SELECT 1 FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '{StrClean(pDossierCode)}'") <> ""
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps CUFD fields that have no settings row. Such fields have no
    ''' U_IsDisplayed, so they are listed only when mandatory (NotNull = 'Y'). Fixed columns named
    ''' in FieldNameList are excluded, and keys 0, 1, 2... are assigned in U_PosX order as rows are
    ''' read.
    ''' </summary>
    Public Shared Function GetListOfZuDossier() As Dictionary(Of Integer, ZuDossier)

        Dim sqlr As String = "select T1.""AliasID"" as ""Nom ZU"",T1.""Descr"" as ""Description ZU"", T0.""U_PosX"", ""TypeID"", ""SizeID"", ""RTable"",""EditType""," &
                          " T0.""U_DisplayType"", ""U_IsReadOnly"", ""NotNull"", ""Dflt""" &
                          " from  CUFD T1 LEFT JOIN ""@IXVINOR_DOSSIERZU"" T0  on T1.""AliasID""=T0.""U_FieldID""" &
                          " where  T1.""TableID""='@IXVINOR_DOSSIER' " &
                          " and (""U_IsDisplayed""='Y' or ""NotNull""='Y') and Upper(""AliasID"") not in(" & FieldNameList.ToUpper() & ")" &
                          " order by ""U_PosX"""


        Dim dicZU As New Dictionary(Of Integer, ZuDossier)
        Dim rsColl As SAPbobsCOM.Recordset = clsSDOne.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rsColl.DoQuery(sqlr)

        While Not rsColl.EoF

            Dim zu As New ZuDossier
            ' Columns are read by position, so these indexes must follow the order of the SELECT
            ' list above.
            zu.Name = rsColl.Fields.Item(0).Value
            zu.DESCR = rsColl.Fields.Item(1).Value
            zu.POSX = rsColl.Fields.Item(2).Value
            zu.TypeID = rsColl.Fields.Item(3).Value
            zu.SizeID = rsColl.Fields.Item(4).Value
            zu.RTable = rsColl.Fields.Item(5).Value
            zu.EditType = rsColl.Fields.Item(6).Value
            zu.DisplayType = rsColl.Fields.Item(7).Value
            ' An empty display type falls back to "ZU".
            If zu.DisplayType = "" Then zu.DisplayType = "ZU"
            zu.IsReadOnly = rsColl.Fields.Item(8).Value
            zu.NotNull = rsColl.Fields.Item(9).Value
            zu.Dflt = rsColl.Fields.Item(10).Value
            dicZU.Add(dicZU.Count, zu)
            rsColl.MoveNext()

        End While

        Return dicZU

    End Function

#End Region

#Region "Insert & Update"

    ''' <summary>
    ''' The caller must set Code first. Name is forced to it, and the creation user and time are
    ''' taken from the company session before the INSERT runs. UpdateDate stays at its default here,
    ''' so it is written as Null.
    ''' </summary>
    Public Sub Add()

        Name = Code

        CreateUser = clsSDOne.sbocomp.UserName
        CreateDate = Now

        Dim Rs As SAPbobsCOM.Recordset = clsSDOne.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Rs.DoQuery(ToInsertStatement())

    End Sub

    ''' <summary>
    ''' Stamps the update user and time, then rewrites every column of the row with this object's
    ''' values, so fields that were never loaded or set are overwritten too.
    ''' </summary>
    Public Sub Update()

        UpdateUser = clsSDOne.sbocomp.UserName
        UpdateDate = Now

        Dim Rs As SAPbobsCOM.Recordset = clsSDOne.sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Rs.DoQuery(ToUpdateStatement())

    End Sub

#End Region

End Class
