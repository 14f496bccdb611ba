Imports System.Data.DataRelationCollection
Imports System.Runtime.InteropServices
Imports System.IO
Imports LorriNo
Imports LorriNo.SBOTools

''' <summary>
''' Adds a right-click menu entry to document line matrices in the SAP Business One client. The
''' entry overwrites one field of the clicked line and pushes the same value along the lines linked
''' to it. init creates the user table SYMETIX_DIMAJ_DOCL and its FormType field if they are
''' missing, then builds event filters from that field's valid values and hooks the events. A
''' right-click captures the line into LigneClic, choosing the menu copies it to LigneMaj and opens
''' SYMETIX_frmupdl, and OK calls UpdateLine. UpdateLine writes the clicked line, walks back through
''' base lines with UpdateBases, walks forward through target lines with UpdateTargets, and records
''' every touched document in DocUpdated. CommitUpdatedDoc then calls a notification procedure once
''' for each recorded document.
''' </summary>
Public Class clsUpdateLinesDocs
    Inherits clsExtensionBase

#Region "Variables Globales"


#Region "Controls"
#Region "Form 'SYMETIX_frmupdl' "

    Shared IXVINOR_UpdateZU As Integer = 0
    ''' <summary>
    ''' Sales table prefixes mapped to display labels, shared by all instances. Appending "1" to a
    ''' prefix gives the line table, and prefixing "O" gives the header table. Only UpdateBases
    ''' fills this map, on its first call, so UpdateTargets depends on UpdateBases having run before
    ''' it.
    ''' </summary>
    Shared ColTableVente As New Hashtable
    ''' <summary>
    ''' Purchase counterpart of ColTableVente. A line's links are searched only within the group its
    ''' own table belongs to, so a sales line never reaches purchase tables. A table in neither
    ''' group is not walked at all.
    ''' </summary>
    Shared ColTableAchat As New Hashtable

    Dim tempPath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\SYMETIX_UPDDOCLINES"

    ''' <summary>
    ''' Written by the constructor and used as the icon of the right-click menu entry.
    ''' </summary>
    Dim logoPath As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "SYMETIX_UPDDOCLINES", "LogoRightClick.jpg")


#End Region
#End Region
#End Region


    ''' <summary>
    ''' Pairs a form type value with its label, so the pair can become one valid value of the
    ''' FormType field.
    ''' </summary>
    Structure StructDocWithDescripion
        Dim Value As String
        Dim Description As String
    End Structure

    ''' <summary>
    ''' Reused buffer for ajouteElement; adding a structure to a Collection boxes a copy, so reusing
    ''' the buffer does not alter entries already stored.
    ''' </summary>
    Dim strucDoc As StructDocWithDescripion

    ''' <summary>
    ''' VB Collection (1-based), filled only by UpdateCollTypeDocument and read by init when the
    ''' FormType field is created.
    ''' </summary>
    Dim collTypeDocument As Collection = Nothing

#Region "Methodes propres à cet AddOn"
    ''' <summary>
    ''' Requires collTypeDocument to exist already. The buffer is reset first so no value is left
    ''' over from the previous pair.
    ''' </summary>
    Private Sub ajouteElement(ByVal ValueType As String, ByVal description As String)

        strucDoc = Nothing


        strucDoc.Value = ValueType
        strucDoc.Description = description


        collTypeDocument.Add(strucDoc)

    End Sub

    ''' <summary>
    ''' Builds a fresh collection on each call, so repeated calls don't pile up duplicates. The 21
    ''' pairs, in this order, become the field's valid values.
    ''' </summary>
    Private Sub UpdateCollTypeDocument()
        collTypeDocument = New Collection

        ajouteElement("149", "Devis client")
        ajouteElement("139", "Commande client")
        ajouteElement("140", "BL client")
        ajouteElement("180", "Retour client")
        ajouteElement("133", "Facture client")
        ajouteElement("179", "Avoir client")
        ajouteElement("60091", "Facture de prép. client")
        ajouteElement("65308", "Demande d'acompte client")
        ajouteElement("65300", "Facture d'acompte client")

        ajouteElement("540000988", "Appel d'offre")
        ajouteElement("142", "Commande fournisseur")
        ajouteElement("143", "BL fournisseur")
        ajouteElement("182", "Retour fournisseur")
        ajouteElement("141", "Facture fournisseur")
        ajouteElement("181", "Avoir fournisseur")
        ajouteElement("60092", "Facture de prép. four.")
        ajouteElement("65309", "Demande d'acompte four.")
        ajouteElement("65301", "Facture d'acompte four.")

        ajouteElement("940", "Transfert de stock")
        ajouteElement("721", "Entrée de Stock")
        ajouteElement("720", "Sortie de stock")

    End Sub




    ''' <summary>
    ''' Runs at construction so the logo file exists before any menu entry points to it; the image
    ''' is saved again each time an instance is created.
    ''' </summary>
    Sub New()
        'Chargement des images
        If Not Directory.Exists(tempPath) Then
            Directory.CreateDirectory(tempPath)
        End If
        My.Resources.LogoRightClick.Save(logoPath, System.Drawing.Imaging.ImageFormat.Jpeg)
    End Sub
#End Region

    ''' <summary>
    ''' Used for both the right-click and the data-load filters. Form types already in the filter go
    ''' into a hashtable first, and each valid value of U_FormType not yet present is then added.
    ''' The filters follow the values stored in the database field, not the list in
    ''' UpdateCollTypeDocument.
    ''' </summary>
    Private Sub DefineRightClick_AndDataLoadFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim ColType As New Hashtable
        Dim oSBObob As SAPbobsCOM.SBObob
        Dim rs As SAPbobsCOM.Recordset

        'verification qu existe pas deja
        For i As Integer = 0 To filter.Count - 1
            ColType.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next


        ' SBObob obtained through the bridge object type; GetFieldValidValues returns one row per
        ' valid value, with the value itself in the first column.
        oSBObob = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge), SAPbobsCOM.SBObob)
        rs = oSBObob.GetFieldValidValues("@SYMETIX_DIMAJ_DOCL", "U_FormType")

        While Not rs.EoF
            If Not ColType.Contains(rs.Fields.Item(0).Value.ToString) Then
                filter.AddEx(rs.Fields.Item(0).Value.ToString)
            End If

            rs.MoveNext()
        End While


    End Sub
    ''' <summary>
    ''' Registers the add-on's own form so its button presses reach sboapp_ItemEvent. Checking first
    ''' keeps the form type from being added twice when the filter already holds it.
    ''' </summary>
    Private Sub DefineItemPressedFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim Col As New Hashtable

        'verification qu existe pas deja
        For i As Integer = 0 To filter.Count - 1
            Col.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        If Not Col.Contains("SYMETIX_frmupdl") Then
            filter.AddEx("SYMETIX_frmupdl")
        End If

    End Sub
    ''' <summary>
    ''' Same check for form close, which sboapp_ItemEvent uses to forget the line being edited.
    ''' </summary>
    Private Sub DefineFormCloseFilter(ByRef filter As SAPbouiCOM.EventFilter)
        Dim Col As New Hashtable

        'verification qu existe pas deja
        For i As Integer = 0 To filter.Count - 1
            Col.Add(filter.Item(i).StringValue, filter.Item(i).StringValue)
        Next
        If Not Col.Contains("SYMETIX_frmupdl") Then
            filter.AddEx("SYMETIX_frmupdl")
        End If

    End Sub


    ''' <summary>
    ''' Documents touched by one update, stored as "ObjType-DocEntry" keys without duplicates.
    ''' UpdateLine clears the list at the start of each run.
    ''' </summary>
    Dim DocUpdated As New List(Of String)

    Private Sub InitDocUpdated()
        DocUpdated.Clear()
    End Sub
    ''' <summary>
    ''' Builds the key from the two numbers; for example, ObjType 13 and DocEntry 58 give "13-58". A
    ''' document reached by several paths is recorded only once.
    ''' </summary>
    Private Sub AddUpdatedDoc(ByVal ObjType As Integer, ByVal DocEntry As Integer)
        Dim cle As String = ObjType.ToString & "-" & DocEntry.ToString

        If Not DocUpdated.Contains(cle) Then
            DocUpdated.Add(cle)
        End If
    End Sub

    ''' <summary>
    ''' Calls SYMETIX_DIMAJ_spTransactionNotification once for each recorded document, using CALL on
    ''' HANA and EXEC otherwise. A nonzero first column means failure, and the second column holds
    ''' the message. The first failure is shown and ends the loop with False, so documents after it
    ''' are not notified. An empty list returns True.
    ''' </summary>
    Private Function CommitUpdatedDoc() As Boolean
        Using goBOM As SBOTools.DI.BusinessObjectManager = New SBOTools.DI.BusinessObjectManager(Nothing)
            With goBOM
                Dim rs As SAPbobsCOM.Recordset = goBOM.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                ' Each key is split back into its parts, so "13-58" passes '13' as the object type
                ' and '58' as the entry.
                For Each cle As String In DocUpdated
                    If SBOTools.IsB1HVersion Then
                        rs.DoQuery("CALL ""SYMETIX_DIMAJ_spTransactionNotification"" ('" & cle.Split("-")(0) & "','U',1,'DocEntry','" & cle.Split("-")(1) & "')")
                    Else
                        rs.DoQuery("EXEC ""SYMETIX_DIMAJ_spTransactionNotification"" '" & cle.Split("-")(0) & "','U',1,'DocEntry','" & cle.Split("-")(1) & "'")
                    End If
                    ' On HANA only: when the procedure returns an error whose text starts with
                    ' "@CALL", the leading "@" is dropped and the rest is run as a query. That
                    ' result then replaces rs, so the check below judges the follow-up call
                    ' instead.
                    If SBOTools.IsB1HVersion AndAlso Not rs.EoF AndAlso rs.Fields.Item(0).Value <> 0 AndAlso rs.Fields.Item(1).Value.ToString.StartsWith("@CALL") Then
                        rs.DoQuery(rs.Fields.Item(1).Value.ToString.Substring(1))
                    End If

                    If Not rs.EoF AndAlso rs.Fields.Item(0).Value <> 0 Then
                        sboapp.StatusBar.SetText("Echec lors de la mise à jour des lignes : (" & rs.Fields.Item(0).Value.ToString & ") " & rs.Fields.Item(1).Value.ToString, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                        Return False

                    End If

                Next


            End With
        End Using


        Return True
    End Function

    ''' <summary>
    ''' Walks forward from one line. It re-reads the line to get its ObjType, searches every table
    ''' of the same group for lines whose BaseType, BaseEntry and BaseLine point to it, and writes
    ''' the value on each one. It then records the document and recurses from that line. Unlike
    ''' UpdateBases, no quantity is compared, so every line copied from this one is updated.
    ''' </summary>
    Private Sub UpdateTargets(ByVal BaseTableName As String, ByVal FieldName As String, ByVal fieldValue As String, ByVal BaseKey As String, ByVal BaseLine As String)
        If ColTableVente.ContainsKey(BaseTableName) Then

            Dim rs As SAPbobsCOM.Recordset
            Dim rs2 As SAPbobsCOM.Recordset
            rs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs2 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' If the line is not found, nothing is done and the recursion stops here.
            rs.DoQuery("Select ""ObjType"", ""DocEntry"", ""LineNum"" from """ & BaseTableName & "1"" where ""DocEntry""='" & BaseKey & "' and ""LineNum""=" & BaseLine)
            If Not rs.EoF Then
                Dim Query As String = ""
                For Each key As String In ColTableVente.Keys
                    If Query <> "" Then Query &= " Union "
                    ' One select per table, joined with Union. With keys QUT and RDR, for example,
                    ' this gives "select 'QUT', ... from QUT1 where ... Union select 'RDR', ...
                    ' from RDR1 where ...". The first column carries the table prefix, so each row
                    ' knows which table to update.
                    Query &= " select '" & key & "', ""DocEntry"", ""LineNum"" , ""ObjType"" from " & key & "1 where ""BaseType""=" & rs.Fields.Item(0).Value.ToString & " and ""BaseEntry""=" & rs.Fields.Item(1).Value.ToString & " and ""BaseLine""=" & rs.Fields.Item(2).Value.ToString
                Next
                ' rs is reused for the union; the source line's values are already written into
                ' the query text.
                rs.DoQuery(Query)
                While Not rs.EoF
                    Dim ObjTableName As String = (rs.Fields.Item(0).Value.ToString)
                    Dim DocEntry As String = (rs.Fields.Item(1).Value.ToString)
                    Dim LineNum As String = (rs.Fields.Item(2).Value.ToString)
                    Dim ObjType As String = (rs.Fields.Item(3).Value.ToString)

                    ' A second recordset is used so that rs keeps its position while updates run.
                    ' fieldValue arrives as a quoted literal and is inserted unchanged.
                    rs2.DoQuery("Update """ & ObjTableName & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" & DocEntry & "' and ""LineNum""=" & LineNum)


                    AddUpdatedDoc(ObjType, DocEntry)
                    ' Recursion depth follows the length of the copy chain, and each level gets
                    ' its own pair of recordsets.
                    UpdateTargets(ObjTableName, FieldName, fieldValue, DocEntry, LineNum)
                    rs.MoveNext()
                End While
            End If

        Else
            ' Purchase branch; identical to the sales branch apart from the map it searches.
            If ColTableAchat.ContainsKey(BaseTableName) Then
                Dim rs As SAPbobsCOM.Recordset
                Dim rs2 As SAPbobsCOM.Recordset
                rs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rs2 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                rs.DoQuery("Select ""ObjType"", ""DocEntry"", ""LineNum"" from """ & BaseTableName & "1"" where ""DocEntry""='" & BaseKey & "' and ""LineNum""=" & BaseLine)

                If Not rs.EoF Then
                    Dim Query As String = ""
                    For Each key As String In ColTableAchat.Keys
                        If Query <> "" Then Query &= " Union "
                        Query &= " select '" & key & "', ""DocEntry"", ""LineNum"" , ""ObjType"" from " & key & "1 where ""BaseType""=" & rs.Fields.Item(0).Value.ToString & " and ""BaseEntry""=" & rs.Fields.Item(1).Value.ToString & " and ""BaseLine""=" & rs.Fields.Item(2).Value.ToString
                    Next
                    rs.DoQuery(Query)
                    While Not rs.EoF
                        Dim ObjTableName As String = (rs.Fields.Item(0).Value.ToString)
                        Dim DocEntry As String = (rs.Fields.Item(1).Value.ToString)
                        Dim LineNum As String = (rs.Fields.Item(2).Value.ToString)
                        Dim ObjType As String = (rs.Fields.Item(3).Value.ToString)

                        rs2.DoQuery("Update """ & ObjTableName & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" & DocEntry & "' and ""LineNum""=" & LineNum)


                        AddUpdatedDoc(ObjType, DocEntry)
                        UpdateTargets(ObjTableName, FieldName, fieldValue, DocEntry, LineNum)
                        rs.MoveNext()
                    End While
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks backward from one line. It reads the line's base link and quantity, then finds the
    ''' base line in the same group, matching on ObjType, DocEntry and LineNum. The base line is
    ''' updated, and the walk recurses from it, only when its quantity equals this line's quantity.
    ''' Otherwise a label for it goes into Aborded and that branch stops.
    ''' </summary>
    Private Sub UpdateBases(ByVal TargetTableName As String, ByVal FieldName As String, ByVal fieldValue As String, ByVal TargetKey As String, ByVal TargetLine As String, ByRef Aborded As Hashtable)
        ' Fills both maps on the first call in the process. Clearing the purchase map as well
        ' keeps the Add calls from failing on keys already present.
        If ColTableVente.Count = 0 Then
            ColTableVente.Clear()
            ColTableAchat.Clear()

            ColTableVente.Add("QUT", "Devis client")
            ColTableVente.Add("RDR", "Commande client")
            ColTableVente.Add("DLN", "BL client")
            ColTableVente.Add("RDN", "Retour client")
            ColTableVente.Add("INV", "Facture client")
            ColTableVente.Add("RIN", "Avoir client")

            ' The purchase quotation table is walked only when the company's Version is above
            ' 881000.
            If sbocomp.Version > 881000 Then
                ColTableAchat.Add("PQT", "Appel d'offre")
            End If

            ColTableAchat.Add("POR", "Commande fournisseur")
            ColTableAchat.Add("PDN", "BL fournisseur")
            ColTableAchat.Add("RPD", "Retour fournisseur")
            ColTableAchat.Add("PCH", "Facture fournisseur")
            ColTableAchat.Add("RPC", "Avoir fournisseur")

        End If
        If ColTableVente.ContainsKey(TargetTableName) Then
            Dim rs As SAPbobsCOM.Recordset
            Dim rs2 As SAPbobsCOM.Recordset
            rs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs2 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            rs.DoQuery("Select ""BaseType"", ""BaseEntry"", ""BaseLine"", ""Quantity"" from " & TargetTableName & "1 where ""DocEntry""='" & TargetKey & "' and ""LineNum""=" & TargetLine)
            If Not rs.EoF Then
                Dim Query As String = ""
                ' Quantity of the line we started from; each base line must match it exactly.
                Dim TtQte As Double = rs.Fields.Item(3).Value


                For Each key As String In ColTableVente.Keys
                    If Query <> "" Then Query &= " Union "
                    ' VisOrder+1 is the line number the user sees; for example, VisOrder 2 is
                    ' shown as "Ligne 3" in the skipped-lines message.
                    Query &= " select '" & key & "', ""DocEntry"", ""LineNum"", ""Quantity"", ""VisOrder""+1 as ""VisualLine"", ""ObjType"" from """ & key & "1"" where ""ObjType""=" & rs.Fields.Item(0).Value.ToString & " and ""DocEntry""=" & rs.Fields.Item(1).Value.ToString & " and ""LineNum""=" & rs.Fields.Item(2).Value.ToString
                Next
                rs.DoQuery(Query)
                While Not rs.EoF
                    Dim ObjTableName As String = (rs.Fields.Item(0).Value.ToString)
                    Dim DocEntry As String = (rs.Fields.Item(1).Value.ToString)
                    Dim LineNum As String = (rs.Fields.Item(2).Value.ToString)
                    Dim BaseQte As Double = rs.Fields.Item(3).Value
                    Dim LineVisuelleNum As String = rs.Fields.Item(4).Value.ToString
                    Dim ObjType As String = (rs.Fields.Item(5).Value.ToString)

                    ' Exact comparison: a delivery line of 10 from an order line of 10 updates the
                    ' order line and keeps walking, but a line of 4 from a line of 10 is skipped
                    ' and reported.
                    If BaseQte = TtQte Then
                        AddUpdatedDoc(ObjType, DocEntry)
                        rs2.DoQuery("Update """ & ObjTableName & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" & DocEntry & "' and ""LineNum""=" & LineNum)

                        UpdateBases(ObjTableName, FieldName, fieldValue, DocEntry, LineNum, Aborded)
                    Else
                        ' The header table is "O" plus the prefix, for example ORDR for RDR, and
                        ' it supplies the DocNum shown to the user.
                        rs2.DoQuery("Select ""DocNum"" from O" & ObjTableName & " where ""DocEntry""='" & DocEntry & "'")
                        If Not rs.EoF Then
                            Dim MsgAb As String = ColTableVente.Item(ObjTableName) + " n° " + rs2.Fields.Item(0).Value.ToString + "(Ligne " + LineVisuelleNum + ")"
                            ' Keys run 0, 1, 2… in order of insertion, so UpdateLine can read them
                            ' back by index. The same label is never listed twice.
                            If Not Aborded.ContainsValue(MsgAb) Then
                                Aborded.Add(Aborded.Count, MsgAb)
                            End If
                        End If
                    End If

                    rs.MoveNext()
                End While

            End If

        Else
            ' Purchase branch; identical to the sales branch apart from the map it reads labels
            ' from.
            If ColTableAchat.ContainsKey(TargetTableName) Then
                Dim rs As SAPbobsCOM.Recordset
                Dim rs2 As SAPbobsCOM.Recordset
                rs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rs2 = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                rs.DoQuery("Select ""BaseType"", ""BaseEntry"", ""BaseLine"", ""Quantity"" from " & TargetTableName & "1 where ""DocEntry""='" & TargetKey & "' and ""LineNum""=" & TargetLine)
                If Not rs.EoF Then
                    Dim Query As String = ""
                    Dim TtQte As Double = rs.Fields.Item(3).Value

                    For Each key As String In ColTableAchat.Keys
                        If Query <> "" Then Query &= " Union "
                        Query &= " select '" & key & "', ""DocEntry"", ""LineNum"", ""Quantity"", ""VisOrder""+1 as ""VisualLine"", ""ObjType"" from """ & key & "1"" where ""ObjType""=" & rs.Fields.Item(0).Value.ToString & " and ""DocEntry""=" & rs.Fields.Item(1).Value.ToString & " and ""LineNum""=" & rs.Fields.Item(2).Value.ToString
                    Next
                    rs.DoQuery(Query)
                    While Not rs.EoF
                        Dim ObjTableName As String = (rs.Fields.Item(0).Value.ToString)
                        Dim DocEntry As String = (rs.Fields.Item(1).Value.ToString)
                        Dim LineNum As String = (rs.Fields.Item(2).Value.ToString)
                        Dim BaseQte As Double = rs.Fields.Item(3).Value
                        Dim LineVisuelleNum As String = rs.Fields.Item(4).Value.ToString
                        Dim ObjType As String = (rs.Fields.Item(5).Value.ToString)

                        If BaseQte = TtQte Then

                            AddUpdatedDoc(ObjType, DocEntry)
                            rs2.DoQuery("Update """ & ObjTableName & "1"" set """ & FieldName & """=" & fieldValue & " where  ""DocEntry""='" & DocEntry & "' and ""LineNum""=" & LineNum)


                            UpdateBases(ObjTableName, FieldName, fieldValue, DocEntry, LineNum, Aborded)
                        Else
                            rs2.DoQuery("Select ""DocNum"" from O" & ObjTableName & " where ""DocEntry""='" & DocEntry & "'")
                            If Not rs.EoF Then
                                Dim MsgAb As String = ColTableAchat.Item(ObjTableName) + " n° " + rs2.Fields.Item(0).Value.ToString + "(Ligne " + LineVisuelleNum + ")"
                                If Not Aborded.ContainsValue(MsgAb) Then
                                    Aborded.Add(Aborded.Count, MsgAb)
                                End If
                            End If
                        End If
                        rs.MoveNext()
                    End While
                End If
            End If

        End If
    End Sub

#Region "Démarrage et événements"
    'Ligne du clic droit, puis ligne ouverte dans SYMETIX_frmupdl : table (ex. RDR), DocEntry, LineNum, ObjType, champ
    Dim LigneClic() As String = Nothing
    ''' <summary>
    ''' Assigning LigneClic here copies only the array reference. A later right-click builds a new
    ''' array for LigneClic, so the line the open form will update stays the same.
    ''' </summary>
    Dim LigneMaj() As String = Nothing

    ''' <summary>
    ''' The order matters: the table and field must exist before the filters read their valid
    ''' values, and the filters are set before the handlers are attached. A failed creation throws
    ''' out of init.
    ''' </summary>
    Public Overrides Sub init(ByVal pApp As SAPbouiCOM.Application, ByVal pComp As SAPbobsCOM.Company)
        MyBase.init(pApp, pComp)

        'Création de la table SYMETIX_DIMAJ_DOCL et de son champ FormType (types de formulaires des documents)
        If Not UDTExists("SYMETIX_DIMAJ_DOCL") Then
            Dim oUserTablesMD As SAPbobsCOM.UserTablesMD = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUserTablesMD.TableName = "SYMETIX_DIMAJ_DOCL"
            oUserTablesMD.TableDescription = "MAJ lignes de documents"
            oUserTablesMD.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTablesMD.Add <> 0 Then Throw New Exception("Impossible de créer la table SYMETIX_DIMAJ_DOCL : " & sbocomp.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserTablesMD)
        End If
        If Not UDFExists("@SYMETIX_DIMAJ_DOCL", "FormType") Then
            ' The type list is built only when the field has to be created.
            UpdateCollTypeDocument()
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "SYMETIX_DIMAJ_DOCL"
            oUserFieldsMD.Name = "FormType"
            oUserFieldsMD.Description = "Type de formulaire"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            ' The first valid value is filled in place, and Add() is called before each later one
            ' to append a new empty entry.
            For i As Integer = 1 To collTypeDocument.Count
                If i > 1 Then oUserFieldsMD.ValidValues.Add()
                ' collTypeDocument(i) returns Object, so .Value and .Description are resolved at
                ' run time.
                oUserFieldsMD.ValidValues.Value = collTypeDocument(i).Value
                oUserFieldsMD.ValidValues.Description = collTypeDocument(i).Description
            Next
            If oUserFieldsMD.Add <> 0 Then Throw New Exception("Impossible de créer le champ 'FormType' pour la table 'SYMETIX_DIMAJ_DOCL' : " & sbocomp.GetLastErrorDescription)
            ObsaTix.Objets.ReleaseComObject(oUserFieldsMD)
        End If

        'Filtres d'événements, en gardant ceux déjà posés
        Dim oFilters As SAPbouiCOM.EventFilters = sboapp.GetFilter
        ' Right-click and data-load events are both limited to the form types listed in the
        ' FormType field.
        DefineRightClick_AndDataLoadFilter(GetEventFilter(oFilters, SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK))
        DefineRightClick_AndDataLoadFilter(GetEventFilter(oFilters, SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD))
        DefineItemPressedFilter(GetEventFilter(oFilters, SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED))
        DefineFormCloseFilter(GetEventFilter(oFilters, SAPbouiCOM.BoEventTypes.et_FORM_CLOSE))
        sboapp.SetFilter(oFilters)

        AddHandler sboapp.RightClickEvent, AddressOf sboapp_RightClickEvent
        AddHandler sboapp.MenuEvent, AddressOf sboapp_MenuEvent
        AddHandler sboapp.ItemEvent, AddressOf sboapp_ItemEvent
    End Sub

    'Clic droit sur une cellule des lignes d'un document : entrée de menu SYMETIX_UPDL, retirée après le clic
    Private Sub sboapp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean)
        ' Before the action, LigneClic is reset so that a click outside a bound matrix cell leaves
        ' it empty and no entry is added. Row > 0 skips the title row.
        Try
            If eventInfo.BeforeAction Then
                LigneClic = Nothing
                Dim oForm As SAPbouiCOM.Form = sboapp.Forms.Item(eventInfo.FormUID)
                If eventInfo.Row > 0 AndAlso oForm.Items.Item(eventInfo.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                    Dim oMatrix As SAPbouiCOM.Matrix = oForm.Items.Item(eventInfo.ItemUID).Specific
                    Dim oBind As SAPbouiCOM.DataBind = oMatrix.Columns.Item(eventInfo.ColUID).DataBind
                    ' Only columns bound to a DB table can give the document keys and field alias.
                    If oBind.TableName <> "" Then
                        Dim oDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(oBind.TableName)
                        ' The line table name loses its last character, so "RDR1" becomes "RDR".
                        ' Data source offsets start at 0 while matrix rows start at 1, hence Row -
                        ' 1. Items: table prefix, DocEntry, LineNum, ObjType, field alias.
                        LigneClic = {oBind.TableName.Substring(0, oBind.TableName.Length - 1), oDS.GetValue("DocEntry", eventInfo.Row - 1).Trim, oDS.GetValue("LineNum", eventInfo.Row - 1).Trim, oDS.GetValue("ObjType", eventInfo.Row - 1).Trim, oBind.Alias}
                        Dim oParams As SAPbouiCOM.MenuCreationParams = sboapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                        oParams.UniqueID = "SYMETIX_UPDL"
                        oParams.String = "Mettre à jour la ligne et ses liens"
                        oParams.Type = SAPbouiCOM.BoMenuType.mt_STRING
                        oParams.Image = logoPath
                        sboapp.Menus.Item("1280").SubMenus.AddEx(oParams)
                    End If
                End If
            ElseIf sboapp.Menus.Exists("SYMETIX_UPDL") Then
                ' After the action, the entry is removed so it does not stay for the next
                ' right-click, and AddEx never meets an existing UID.
                sboapp.Menus.RemoveEx("SYMETIX_UPDL")
            End If
        Catch ex As Exception
            ' Errors are shown in the status bar and not rethrown to the client.
            sboapp.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    'Entrée SYMETIX_UPDL : ouvre SYMETIX_frmupdl pour la ligne du clic droit
    Private Sub sboapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try
            ' The menu exists only after a right-click has filled LigneClic. The form is loaded
            ' from the embedded SYMETIX_frmupdl.srf, and its lChamp label shows the field alias.
            If pVal.BeforeAction AndAlso pVal.MenuUID = "SYMETIX_UPDL" Then
                LigneMaj = LigneClic
                Using sr As New StreamReader(GetType(clsUpdateLinesDocs).Assembly.GetManifestResourceStream("SYMETIX_frmupdl.srf"))
                    sboapp.LoadBatchActions(sr.ReadToEnd)
                End Using
                sboapp.Forms.Item("SYMETIX_frmupdl").Items.Item("lChamp").Specific.Caption = LigneMaj(4)
            End If
        Catch ex As Exception
            sboapp.StatusBar.SetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    'OK : mise à jour de la ligne et de ses liens ; OK, Annuler ou fermeture : la ligne est oubliée
    Private Sub sboapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        ' Only after-action events of the add-on's own form type are handled.
        If pVal.FormTypeEx <> "SYMETIX_frmupdl" OrElse pVal.BeforeAction Then Exit Sub
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
            LigneMaj = Nothing
        ElseIf pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso (pVal.ItemUID = "1" OrElse pVal.ItemUID = "2") Then
            ' The update runs before Close, because the FORM_CLOSE event raised by closing clears
            ' LigneMaj.
            If pVal.ItemUID = "1" Then UpdateLine(sboapp.Forms.Item(FormUID).Items.Item("tValeur").Specific.Value)
            sboapp.Forms.Item(FormUID).Close()
        End If
    End Sub

    ''' <summary>
    ''' Order of work: the clicked line itself, then base lines with their skipped-line report, then
    ''' target lines, then notification of every touched document.
    ''' </summary>
    Private Sub UpdateLine(ByVal pValeur As String)
        Try
            'La ligne elle-même : valeur passée en paramètre
            SBOTools.ADO.VerifCnx()
            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = SBOTools.ADO.ADOcnSBO
            ' The value and keys go in as ADO parameters, while the table and field names are
            ' joined into the text because they cannot be parameters.
            cmd.CommandText = "Update """ & LigneMaj(0) & "1"" set """ & LigneMaj(4) & """=? where ""DocEntry""=? and ""LineNum""=?"
            cmd.Execute(Nothing, New Object() {pValeur, LigneMaj(1), LigneMaj(2)})

            'Les lignes de base et cibles : valeur en littéral SQL
            Dim fieldValue As String = "'" & ObsaTix.Objets.StrClean(pValeur, False) & "'"
            Dim Aborded As New Hashtable
            InitDocUpdated()
            ' The clicked document is recorded first so it is notified with the others; the
            ' ObjType string is converted to the Integer parameter.
            AddUpdatedDoc(LigneMaj(3), LigneMaj(1))
            ' UpdateBases runs before UpdateTargets because it fills the shared table maps that
            ' UpdateTargets reads.
            UpdateBases(LigneMaj(0), LigneMaj(4), fieldValue, LigneMaj(1), LigneMaj(2), Aborded)
            If Aborded.Count > 0 Then
                Dim Msg As String = "Lignes non mises à jour (quantité différente) :"
                For i As Integer = 0 To Aborded.Count - 1
                    ' Aborded is read by its integer keys 0 to Count - 1, in the order the labels
                    ' were added.
                    Msg &= vbCrLf & Aborded(i)
                Next
                sboapp.MessageBox(Msg)
            End If
            ' The forward walk starts only from the clicked line, not from the base lines updated
            ' above.
            UpdateTargets(LigneMaj(0), LigneMaj(4), fieldValue, LigneMaj(1), LigneMaj(2))
            ' Success is reported only when every notification call returned zero.
            If CommitUpdatedDoc() Then sboapp.StatusBar.SetText("Lignes mises à jour", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        Catch ex As Exception
            ' An exception from any step ends the run here; later steps are not attempted.
            sboapp.StatusBar.SetText("Echec lors de la mise à jour des lignes : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

End Class
