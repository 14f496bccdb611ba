Imports ObsaTix.Objets
Imports System.Math
Imports System.Web

Partial Public Class SBOTools

    Public Shared Recherche2SQL_DefaultAutoStartWith As Boolean
    Public Shared Recherche2SQL_DefaultAutoStrClean As Boolean
    Public Shared Function GetItemDevise(ByVal pItemCode As String, Optional ByVal pCardCode As String = "", Optional ByVal pQte As Double = 0.0, Optional ByVal pDateTransaction As DateTime = Nothing) As Object
        Dim comObj As SAPbobsCOM.SBObob
        Dim rs As SAPbobsCOM.Recordset

        Dim ItemDevisePrix As Object
        comObj = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        rs = comObj.GetItemPrice(pCardCode, pItemCode, pQte, pDateTransaction)

        ItemDevisePrix = rs.Fields.Item(1).Value

        ObsaTix.Objets.ReleaseComObject(comObj)
        ObsaTix.Objets.ReleaseComObject(rs)

        Return ItemDevisePrix
    End Function

    ''' <summary>
    ''' Renvoi la lettre STR associé à un numéro d'étage ou emplacement
    ''' </summary>
    ''' <param name="pContractID">numéro d'affection du bien</param>
    ''' <returns>Lettre d'étage ou d'emplacement</returns>
    Public Function GetInstallLocationContrat(ByVal pContractID As Integer) As String
        Dim rs As SAPbobsCOM.Recordset
        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT ""instLction"" FROM ""CTR1"" INNER JOIN ""OINS"" ON OINS.""insID""=CTR1.""InsID"" WHERE ""CTR1"".""ContractID""=" & pContractID.ToString)
        If rs.EoF Then
            GetInstallLocationContrat = ""
        Else
            GetInstallLocationContrat = rs.Fields(0).Value
        End If
        ObsaTix.Objets.ReleaseComObject(rs)
    End Function

    ''' <summary>
    ''' Permet de récuperer le nom d'un tiers à partir de son code SAP
    ''' </summary>
    ''' <param name="pCardCode">Code SAP du Tiers</param>
    ''' <returns>Nom Du Tiers</returns>
    Public Function GetCardName(ByVal pCardCode As String) As String
        Dim rs As SAPbobsCOM.Recordset
        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode""='" & StrClean(pCardCode, False) & "'")
        If rs.EoF Then
            GetCardName = ""
        Else
            GetCardName = rs.Fields(0).Value
        End If
        ObsaTix.Objets.ReleaseComObject(rs)
    End Function

    ''' <summary>
    ''' Applique une request SELECT...FROM...WHERE et retourne le résultat sous forme d'une chaine de caractère
    ''' </summary>
    ''' <param name="pRequestField">Un ou plusieurs champs de la requete SELECT</param>
    ''' <param name="pTable">Table de la requête SELECT FROM</param>
    ''' <param name="pKeyField">Champs clef de la clause WHERE</param>
    ''' <param name="pValueKey">Valeur du champs clef de la clause WHERE</param>
    ''' <returns>Un enregistrement sous forme de chaine de caractère (soure en cas de plusieurs champs</returns>
    ''' <remarks>Le résultat sera toujours du type STRING quel que soit le type réel du champ</remarks>
    Public Shared Function GetSelectFromWhere(ByVal pRequestField As String, ByVal pTable As String, ByVal pKeyField As String, ByVal pValueKey As String) As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT " & pRequestField & " FROM " & pTable & " WHERE " & pKeyField & "=" & pValueKey)
        If rs.EoF Then
            GetSelectFromWhere = ""
        Else
            GetSelectFromWhere = rs.Fields(0).Value.ToString
        End If
        ObsaTix.Objets.ReleaseComObject(rs)
    End Function

    ''' <summary>
    ''' Applique une request SELECT et retourne la première colonne du premier enregistrement
    ''' </summary>
    ''' <param name="pReqSql">Requete SELECT</param>
    ''' <returns>Retourne uniquement la première colonne du premier enregistrement sous forme d'une chaine de caractère'</returns>
    ''' <remarks>Le résultat sera toujours du type STRING quel que soit le type réel du champ</remarks>
    Public Shared Function GetSelect(ByVal pReqSql As String) As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            rs.DoQuery(pReqSql)
            If rs.EoF Then
                GetSelect = ""
            Else
                GetSelect = rs.Fields(0).Value.ToString
            End If
            ObsaTix.Objets.ReleaseComObject(rs)
        Catch ex As Exception
            ObsaTix.Objets.ReleaseComObject(rs)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Execute une requete SELECT sans renvoyer son résultat
    ''' </summary>
    ''' <param name="pReqSql">Reqète SQL</param>
    Public Shared Sub SQLExec(ByVal pReqSql As String)
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(pReqSql)
        ObsaTix.Objets.ReleaseComObject(rs)
    End Sub

    ''' <summary>
    ''' Renvoi une date à partir d'une chaine au format de la base SAP (AAAAMMJJ)
    ''' </summary>
    ''' <param name="pStr">Chaine de caractère à transformer</param>
    ''' <returns>Date SAP</returns>
    Public Shared Function DStr2Date(ByVal pStr As String) As Date
        If pStr.Length > 6 Then
            Return New DateTime(CInt(pStr.Substring(0, 4)), CInt(pStr.Substring(4, 2)), CInt(pStr.Substring(6)))
        End If
    End Function

    ''' <summary>
    ''' Convertit une chaine de texte en heure
    ''' </summary>
    ''' <param name="pStr">Chaine de caractère</param>
    ''' <returns>Heure</returns>
    Public Shared Function TStr2Time(ByVal pStr As String) As Date
        Return CDate(pStr)
    End Function

    ''' <summary>
    ''' Formate en hh:mm une valeur entière en ligne
    ''' </summary>
    Public Shared Function Int2StrTime(ByVal pTime As Integer) As String
        Return Format(pTime / 100, "0.00").Replace(".", ":").Replace(",", ":").Trim
    End Function

    ''' <summary>
    ''' Renvoi une chaine de caractères au format de la base SAP (AAAAMMJJ)
    ''' </summary>
    ''' <param name="pDate">Date à transformer</param>
    ''' <returns>Chaine de caractère</returns>
    Public Shared Function Date2Str(ByVal pDate As Date) As String
        Return Format(pDate, "yyyyMMdd")
    End Function

    ''' <summary>
    ''' Formate une chaine de recherche saisie par l'utilisateur à la syntaxe wild card SQL
    ''' </summary>
    ''' <param name="pStrRecherche">chaine saisie par l'utilisateur</param>
    ''' <param name="pAutoStrClean">Formatage systéamtique de la chaine saisie (Cf StrClean)</param>
    ''' <param name="pAutoStartWith">La chaine de caractère devra impérativement commencer par la lettre saisie</param>
    ''' <returns>chaine formatée SQL</returns>
    ''' <remarks>La syntaxe de récherche normal est * pour tous les caractères, ? pour un seul ? or, SQL utilise % et _ il faut taiter
    ''' la chaine de caractère pour échapper les caractères wild card SQL _ et %. Du fait de l'utilisation du caracètre * comme jocker,
    ''' les caractère % (saisie directe du caractère au clavier) sont transformé en [%] ce qui a pour effet d'indiquer urecherche de caractère litéral</remarks>
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String, ByVal pAutoStrClean As Boolean, ByVal pAutoStartWith As Boolean) As String
        Dim RetRecherche = pStrRecherche.Replace("%", "[%]").Replace("_", "[_]").Replace("*", "%")

        If pAutoStartWith Then
            If Not RetRecherche.EndsWith("%") Then RetRecherche &= "%"
        Else
            If RetRecherche.StartsWith("%") Then
                If Not RetRecherche.EndsWith("%") Then RetRecherche &= "%"
            End If
        End If
        If pAutoStrClean Then RetRecherche = StrClean(RetRecherche, False)
        Return RetRecherche
    End Function
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String, ByVal pAutoStrClean As Boolean) As String
        Return Recherche2SQL(pStrRecherche, pAutoStrClean, Recherche2SQL_DefaultAutoStartWith)
    End Function
    Public Shared Function Recherche2SQL(ByVal pStrRecherche As String) As String
        Return Recherche2SQL(pStrRecherche, Recherche2SQL_DefaultAutoStrClean, Recherche2SQL_DefaultAutoStartWith)
    End Function

    ''' <summary>
    ''' Positionne en justification à droite les colonnes numeric de la grille passée en paramètre
    ''' </summary>
    ''' <param name="ZeGrid">Grid de SBO</param>
    Public Shared Sub SetRightJustifiedColumns(ByRef ZeGrid As SAPbouiCOM.Grid)
        ' Parcours de toutes les colonnes de la table associée à la grille
        With ZeGrid.DataTable.Columns
            For i As Integer = 0 To .Count - 1
                Dim column As SAPbouiCOM.DataColumn = .Item(i)
                If column.Type = SAPbouiCOM.BoFieldsType.ft_Float OrElse _
                   column.Type = SAPbouiCOM.BoFieldsType.ft_Quantity OrElse _
                   column.Type = SAPbouiCOM.BoFieldsType.ft_Measure OrElse _
                   column.Type = SAPbouiCOM.BoFieldsType.ft_Percent OrElse _
                   column.Type = SAPbouiCOM.BoFieldsType.ft_Price OrElse _
                    column.Type = SAPbouiCOM.BoFieldsType.ft_Rate OrElse _
                    column.Type = SAPbouiCOM.BoFieldsType.ft_Sum OrElse _
                    column.Type = SAPbouiCOM.BoFieldsType.ft_Integer Then
                    ZeGrid.Columns.Item(i).RightJustified = True
                End If

            Next
        End With

    End Sub

    ''' <summary>
    ''' Ajoute une permission dans les autorisations utilisateurs
    ''' </summary>
    ''' <param name="PermKey">Clef de la permissions</param>
    ''' <param name="PermName">Libellé de la permission</param>
    ''' <param name="permType">Type de permission</param>
    ''' <param name="ParentPermKey">Clef de la permission parente</param>
    ''' <param name="FormType">(optionel) ID du formulaire</param>
    ''' <param name="RenamePermIfDiff">(optionel) Renommer la permission si le libelle différe</param>
    ''' <returns>Code retour de SBO</returns>
    Public Shared Function CheckAuth(ByVal PermKey As String, ByVal PermName As String, ByVal permType As SAPbobsCOM.BoUPTOptions, Optional ByVal ParentPermKey As String = Nothing, Optional ByVal FormType As String = Nothing, Optional ByVal RenamePermIfDiff As Boolean = False) As Integer
        Dim oUPT As SAPbobsCOM.UserPermissionTree = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
        Dim ret As Integer
        If Not oUPT.GetByKey(PermKey) Then
            oUPT.PermissionID = PermKey
            oUPT.Name = PermName
            If ParentPermKey IsNot Nothing Then
                oUPT.ParentID = ParentPermKey
            End If
            If FormType IsNot Nothing Then
                oUPT.UserPermissionForms.FormType = FormType
            End If
            oUPT.Options = permType
            ret = oUPT.Add
        ElseIf RenamePermIfDiff And oUPT.Name <> PermName Then
            oUPT.Name = PermName
            ret = oUPT.Update
        Else
            ret = 0
        End If
        ObsaTix.Objets.ReleaseComObject(oUPT)
        Return ret
    End Function

    ''' <summary>
    ''' Supprime une permissiosn des autorisations utilisateurs
    ''' </summary>
    ''' <param name="PermKey">Clef de la permission</param>
    ''' <returns>Code retour de SBO</returns>
    Public Shared Function RemoveAuth(ByVal PermKey As String) As Integer
        Dim oUPT As SAPbobsCOM.UserPermissionTree = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
        If oUPT.GetByKey(PermKey) Then
            RemoveAuth = oUPT.Remove
        End If
        ObsaTix.Objets.ReleaseComObject(oUPT)
    End Function

    ''' <summary>
    ''' Ajoute une recherche formatée
    ''' </summary>
    ''' <param name="CatName">Nom de la categorie de requete</param>
    ''' <param name="QueryName">Nom de la requete</param>
    ''' <param name="Query">Libellé SQL de la requete</param>
    ''' <param name="Form">(Optionnel) Formulaire lié a la requete (clef DB2S)</param>
    ''' <param name="Item">(Optionnel) Item du formulaire lié a la requete (clef DB2S)</param>
    ''' <param name="Col">(Optionnel) Colonne de la matrice ou de la grille lié à la requete (clef DB2S)</param>
    ''' <param name="OnUpdatedItem">(Optionnel) Rafraichir la requete dès lors que cette item change</param>
    ''' <param name="OverwriteQuery">(Optionnel) Remplacer la requête et la recherche formatée existantes</param>
    ''' <returns><c>0</c> Pas d'erreur  <c>-1</c> erreur à l'ajout</returns>
    ''' <remarks>Se rassurer que la recherche formatée n'existe pas avant de l'ajouter sinon, le KEY_INDEX_CHECE sera jété.
    ''' Si la query concerne un tableau utilisateu, il suffit de mettre le nom de la table SAP dans Form et de renseigner la colonne.
    ''' Le module trouvera le formID associé au tableau utilisateur et l'affectera sans aucune intervention.</remarks>
    Public Shared Function CheckFormatedSearch(ByVal CatName As String, ByVal QueryName As String, ByVal Query As String, Optional ByVal Form As String = Nothing, Optional ByVal Item As String = Nothing, Optional ByVal Col As String = "-1", Optional ByVal OnUpdatedItem As String = Nothing, Optional ByVal OverwriteQuery As Boolean = False) As Integer
        Dim Rec As SAPbobsCOM.Recordset
        Rec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Rec.DoQuery("SELECT ""CategoryId"" FROM ""OQCN"" WHERE ""CatName""='" & StrClean(CatName, False) & "'")
        Dim CatID As Long
        If Rec.EoF Then
            Dim oCat As SAPbobsCOM.QueryCategories
            oCat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories)
            oCat.Name = CatName
            If oCat.Add() Then
                ObsaTix.Objets.ReleaseComObject(Rec)
                ObsaTix.Objets.ReleaseComObject(oCat)
                Return -1
            End If
            Rec.DoQuery("SELECT ""CategoryId"" FROM ""OQCN"" WHERE ""CatName""='" & StrClean(CatName, False) & "'")
            If Rec.EoF Then
                ObsaTix.Objets.ReleaseComObject(Rec)
                ObsaTix.Objets.ReleaseComObject(oCat)
                Return -1
            End If
            ObsaTix.Objets.ReleaseComObject(oCat)
        End If

        CatID = Rec.Fields.Item("CategoryId").Value
        Dim oUserQuery As SAPbobsCOM.UserQueries
        oUserQuery = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
        Rec.DoQuery("SELECT ""IntrnalKey"" FROM ""OUQR"" WHERE ""QCategory""=" & CatID.ToString & " AND ""QName""='" & StrClean(QueryName, False) & "'")
        If Not Rec.EoF Then
            If Not oUserQuery.GetByKey(Rec.Fields.Item(0).Value, CatID) Then
                Throw New Exception("La requête '" & QueryName & "' existe bien dans la base mais son accès est impossible.")
            End If
        End If
        oUserQuery.Query = Query
        oUserQuery.QueryCategory = CatID
        oUserQuery.QueryDescription = QueryName
        Dim ret As Integer

        If Not Rec.EoF Then
            If OverwriteQuery Then
                ret = oUserQuery.Update
            Else
                ret = 0
            End If
        Else
            ret = oUserQuery.Add
        End If

        If ret Then
            ObsaTix.Objets.ReleaseComObject(oUserQuery)
            ObsaTix.Objets.ReleaseComObject(Rec)
            Return -1
        End If

        Rec.DoQuery("SELECT ""IntrnalKey"" FROM ""OUQR"" WHERE ""QCategory""=" & CatID.ToString & " AND ""QName""='" & StrClean(QueryName, False) & "'")
        If Rec.EoF Then
            ObsaTix.Objets.ReleaseComObject(oUserQuery)
            ObsaTix.Objets.ReleaseComObject(Rec)
            Return -1
        End If
        Dim QueryID As Integer
        QueryID = Rec.Fields.Item("IntrnalKey").Value
        If Not (Form Is Nothing) And Not (Item Is Nothing) Then
            If Form.StartsWith("@") Then
                'formulaire de base de donné : On cherche le Form ID
                Dim RecBDD As SAPbobsCOM.Recordset
                RecBDD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                RecBDD.DoQuery("SELECT CAST(11000+""TblNum"" AS VARCHAR(5)) AS ""FormID"" FROM ""OUTB"" WHERE ""TableName""='" & StrClean(Form.Substring(1), False) & "'")
                If RecBDD.EoF Then
                    Throw New Exception("Impossible d'affecter la requête " & QueryName & " à la table " & Form & " : Table utilisateur inexistante")
                Else
                    Form = RecBDD.Fields.Item(0).Value
                    Col = Item
                    Item = "3"
                End If
            End If
            Dim oFS As SAPbobsCOM.FormattedSearches
            oFS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oFormattedSearches)
            If Col <> "-1" Then
                Rec.DoQuery("SELECT ""IndexID"" FROM ""CSHS"" WHERE ""FormID""='" & StrClean(Form, False) & "' AND ""ItemID""='" & StrClean(Item, False) & "' AND ""ColID""='" & StrClean(Col, False) & "'")
            Else
                Rec.DoQuery("SELECT ""IndexID"" FROM ""CSHS"" WHERE ""FormID""='" & StrClean(Form, False) & "' AND ""ItemID""='" & StrClean(Item, False) & "'")
            End If

            If Not Rec.EoF Then
                oFS.GetByKey(Rec.Fields.Item("IndexID").Value)
            End If

            oFS.Action = SAPbobsCOM.BoFormattedSearchActionEnum.bofsaQuery
            oFS.FormID = Form
            oFS.ItemID = Item
            If Col <> "-1" Then
                oFS.ColumnID = Col
            End If
            oFS.QueryID = QueryID
            If Not (OnUpdatedItem Is Nothing) Then
                oFS.ByField = IIf(Col = "-1", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                oFS.Refresh = SAPbobsCOM.BoYesNoEnum.tYES
                oFS.FieldID = OnUpdatedItem
            End If
            If Rec.EoF Then
                ret = oFS.Add
            Else
                If OverwriteQuery Then
                    ret = oFS.Update
                Else
                    ret = 0
                End If
            End If

            If ret Then
                ObsaTix.Objets.ReleaseComObject(oUserQuery)
                ObsaTix.Objets.ReleaseComObject(oFS)
                ObsaTix.Objets.ReleaseComObject(Rec)
                Return -1
            Else
                ObsaTix.Objets.ReleaseComObject(oFS)
            End If
        End If
        ObsaTix.Objets.ReleaseComObject(oUserQuery)
        ObsaTix.Objets.ReleaseComObject(Rec)
        Return 0

    End Function

    ''' <summary>
    ''' Execute une requete utilisateur via le menu
    ''' </summary>
    ''' <param name="CatName">Nom de la categorie de queyr</param>
    ''' <param name="QueryName">Nom de la requete</param>
    ''' <remarks>Les nom de catregories et de requetes doivent exiter préalablemnt sinon, une execption est levée
    ''' Cette fonction peut échouer st des requetes de meme nom exitent dans le meme categorie (même si elle existe dans un répertoire different)</remarks>
    Public Shared Sub ExecuteUserQuery(ByVal CatName As String, ByVal QueryName As String)
        Dim mymenu As SAPbouiCOM.Menus
        Dim i As Integer, j As Integer
        Static udtqr As New Hashtable

        If udtqr.ContainsKey(CatName & "->" & QueryName) Then
            SBOapp.ActivateMenuItem(udtqr(CatName & "->" & QueryName))
        Else
            mymenu = SBOapp.Menus.Item("53248").SubMenus

            For i = 0 To mymenu.Count - 1
                If mymenu.Item(i).String.ToUpper = CatName.ToUpper Then
                    mymenu = mymenu.Item(i).SubMenus
                    For j = 0 To mymenu.Count - 1
                        If mymenu.Item(j).String.ToUpper = QueryName.ToUpper Then
                            udtqr.Add(CatName & "->" & QueryName, mymenu.Item(j).UID)
                            mymenu.Item(j).Activate()
                            Exit Sub
                        End If
                    Next j
                    Throw New Exception("Le menu n'existe pas")
                End If
            Next i
            Throw New Exception("Le menu n'existe pas")
        End If

    End Sub

    ''' <summary>
    ''' Ajout le droit sur un tableau utilisateur
    ''' </summary>
    ''' <param name="TableName">Nom de la table dans la base</param>
    ''' <param name="ParentPermKey">Module parent</param>
    ''' <returns>Code retour</returns>
    ''' <remarks>Ne pas utilisé avec les tableau utlisateur master-detail</remarks>
    Public Shared Function CheckAuth(ByVal TableName As String, ByVal ParentPermKey As String) As Integer
        Dim Rec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Rec.DoQuery("Select * from ""OUTB"" where ""TableName""='" & TableName.Replace("'", "''") & "'")

        If Not Rec.EoF Then

            Dim oUPT As SAPbobsCOM.UserPermissionTree = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserPermissionTree)
            If Not oUPT.GetByKey("IXVINOR_UDT" & Rec.Fields.Item("TblNum").Value.ToString) Then
                oUPT.PermissionID = "IXVINOR_UDT" & Rec.Fields.Item("TblNum").Value.ToString
                oUPT.Name = "Table " & TableName
                oUPT.ParentID = ParentPermKey
                oUPT.UserPermissionForms.FormType = "11" & Rec.Fields.Item("TblNum").Value.ToString.PadLeft(3, "0")
                oUPT.Options = SAPbobsCOM.BoUPTOptions.bou_FullReadNone
                ObsaTix.Objets.ReleaseComObject(Rec)
                CheckAuth = oUPT.Add
                ObsaTix.Objets.ReleaseComObject(oUPT)
                Exit Function
            End If

            ObsaTix.Objets.ReleaseComObject(oUPT)
            ObsaTix.Objets.ReleaseComObject(Rec)
            Return 0

        End If

        ObsaTix.Objets.ReleaseComObject(Rec)
        Return -1

    End Function

    ''' <summary>
    ''' Verifie les droits accès d'utilisateur autorisation
    ''' </summary>
    ''' <param name="PermKey">Clef de l'autorisation</param>
    ''' <returns>N, RT, RD, RTD</returns>
    Public Shared Function HasAuth(ByVal PermKey As String) As String
        Dim om As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim ret = om.GetSystemPermission(SBOcomp.UserName, PermKey)
        HasAuth = om.ConvertEnumValueToValidValue("BoPermission", ret.Fields.Item(0).Value)
        ObsaTix.Objets.ReleaseComObject(ret)
        ObsaTix.Objets.ReleaseComObject(om)
    End Function

    ''' <summary>
    ''' Verifie les droits accès d'utilisateur autorisation
    ''' </summary>
    ''' <param name="PermKey">Clef de l'autorisation</param>
    ''' <returns>SAPbobsCOM.BoPermission</returns>
    Public Shared Function GetAuth(ByVal PermKey As String) As SAPbobsCOM.BoPermission
        Dim om As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim ret = om.GetSystemPermission(SBOcomp.UserName, PermKey)
        GetAuth = ret.Fields.Item(0).Value
        ObsaTix.Objets.ReleaseComObject(ret)
        ObsaTix.Objets.ReleaseComObject(om)
    End Function

    ''' <summary>
    ''' Verifie les droits accès sur un type utilisateur
    ''' </summary>
    ''' <param name="TableName">Nom utilisateur de la table dans la base SAP</param>
    ''' <returns>N, RT, RD, RTD</returns>
    Public Shared Function HasAuthOnUDT(ByVal TableName As String) As String
        Dim Rec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Rec.DoQuery("Select * from ""OUTB"" where ""TableName""='" & TableName.Replace("'", "''") & "'")

        If Not Rec.EoF Then
            Dim om As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            Dim TblNum As String = Rec.Fields.Item("TblNum").Value.ToString
            ObsaTix.Objets.ReleaseComObject(Rec)
            Rec = om.GetSystemPermission(SBOcomp.UserName, "IXVINOR_UDT" & TblNum)
            Dim Ret As String = om.ConvertEnumValueToValidValue("BoPermission", Rec.Fields.Item(0).Value)
            ObsaTix.Objets.ReleaseComObject(Rec)
            ObsaTix.Objets.ReleaseComObject(om)
            Return Ret
        End If

        ObsaTix.Objets.ReleaseComObject(Rec)
        Return "N"

    End Function

    ''' <summary>
    ''' Obtien l'ID d'un formulaire de table SAP à partir du nom de la table utilisateur
    ''' </summary>
    ''' <param name="pUserTable">Nom de la table utilisateur</param>
    ''' <returns>ID du formulaire upposé de taltble utilisateur</returns>
    ''' <remarks>SBO ne permet pas de créer des formulaire pour les tables UDT. Le tableau utilisateur s'ouvre dans un formulaire
    ''' dedié aux formualires utilisateur supposés de base utilisateur. Cette id est nécessaire pour changer le contexte d'utilisation
    ''' d'une table dans le cadre de recherches formatées notemment. C'est une fonction couteuse en temps de traitement. Il est inutile
    ''' de réinterogrer en cas d'utilisation repété. IL VAUT MEUX STOCKER LES CLEFS DB2S DANS UN COMPOSANT DONT LE LIEU VARIE EN FONCTION
    ''' DU BESOIN.</remarks>
    Public Shared Function GetUserTableFormID(ByVal pUserTable As String) As String
        Dim UserTable As String = pUserTable
        If UserTable.StartsWith("@") Then
            UserTable = UserTable.Substring(1)
        End If
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT CAST(11000+""TblNum"" AS VARCHAR(5)) AS ""FormID"" FROM ""OUTB"" WHERE ""TableName""='" & StrClean(UserTable, False) & "'")
        If rs.EoF Then
            ObsaTix.Objets.ReleaseComObject(rs)
            Throw New Exception("Table utilisateur '" & pUserTable & "' inexistante")
        Else
            GetUserTableFormID = rs.Fields.Item(0).Value
        End If
        ObsaTix.Objets.ReleaseComObject(rs)
    End Function

    Public Sub ReLoadForm(ByVal pformUID As String, Optional ByVal ItemKey As String = "8")
        If SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Or SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE Then
            Dim NumDoc As String = SBOforms.Item(pformUID).Items.Item(ItemKey).Specific.String
            SBOforms.Item(pformUID).Select()
            SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
            SBOforms.Item(pformUID).Items.Item(ItemKey).Specific.String = NumDoc
            SBOforms.Item(pformUID).Items.Item("1").Click()
        End If
    End Sub

End Class
