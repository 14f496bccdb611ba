Imports System.Xml

Partial Public Class SBOTools

#Region " funcs de sélection dans grid "

    Public Shared Sub SelectGridRow(ByRef pGrid As SAPbouiCOM.Grid, ByVal pEvent As SAPbouiCOM.ItemEvent)
        ' A row of -1 means no data row was hit, so the selection is emptied, except on the row
        ' header of a single-selection grid, where it selects every row.
        If pEvent.Row = -1 AndAlso Not (pEvent.ColUID = "RowsHeader" AndAlso pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single) Then
            If pGrid.Rows.SelectedRows.Count > 0 Then
                pGrid.Rows.SelectedRows.Clear()
            End If
        Else
            'si la selection est de type BoMatrixSelect.ms_Auto
            If pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then
                ' In automatic mode, clicking the only selected row deselects it; any other click
                ' leaves just that row.
                If pGrid.Rows.IsSelected(pEvent.Row) Then
                    pGrid.Rows.SelectedRows.Clear()
                Else
                    pGrid.Rows.SelectedRows.Clear()
                    pGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
                'sinon si la selection est de type BoMatrixSelect.ms_Single
            ElseIf pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single Then
                'Handle Select all
                If pEvent.Row = -1 AndAlso pEvent.ColUID = "RowsHeader" Then
                    pGrid.Rows.SelectedRows.AddRange(0, pGrid.Rows.Count)
                Else
                    'clic simple : on vide avant de selectionner
                    If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_None Then
                    Else
                        pGrid.Rows.SelectedRows.Clear()
                    End If
                    'selection par ligne
                    Dim oLastRowSelected As Integer = -1
                    If pGrid.Rows.SelectedRows.Count >= 1 Then
                        ' With row order, this is the highest-numbered selected row, the anchor
                        ' for a range.
                        oLastRowSelected = pGrid.Rows.SelectedRows.Item(pGrid.Rows.SelectedRows.Count - 1, SAPbouiCOM.BoOrderType.ot_RowOrder)
                    End If
                    'clic simple
                    If pEvent.Modifiers <> 512 Then
                        If pGrid.Rows.IsSelected(pEvent.Row) Then
                            pGrid.Rows.SelectedRows.Remove(pEvent.Row)
                        Else
                            pGrid.Rows.SelectedRows.Add(pEvent.Row)
                        End If
                    Else
                        ' With nothing already selected, a range click selects nothing.
                        If oLastRowSelected <> -1 Then
                            If pEvent.Row < oLastRowSelected Then
                                ' For example, an anchor of 7 and a click on row 3 gives
                                ' AddRange(3, 5), covering rows 3 to 7.
                                pGrid.Rows.SelectedRows.AddRange(pEvent.Row, 1 + oLastRowSelected - pEvent.Row)
                            Else
                                pGrid.Rows.SelectedRows.AddRange(oLastRowSelected, 1 + pEvent.Row - oLastRowSelected)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Shared Sub SelectGridRow_Recurs(ByRef pGrid As SAPbouiCOM.Grid, ByVal pRow As Integer, ByVal pSelected As Boolean)
        ' Automatic mode keeps at most one row, so the earlier selection is dropped.
        If pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then
            pGrid.Rows.SelectedRows.Clear()
        End If

        If pSelected Then
            pGrid.Rows.SelectedRows.Add(pRow)
        Else
            If pGrid.Rows.IsSelected(pRow) Then
                pGrid.Rows.SelectedRows.Remove(pRow)
            End If
        End If

        If pGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single Then
            ' The parent is expanded first so its child rows exist in the grid. Children follow
            ' their parent, so the scan starts at pRow, and each child's own subtree is handled
            ' recursively. Expanding a child adds rows, so the row count is read at each step.
            If Not pGrid.Rows.IsLeaf(pRow) Then
                If Not pGrid.Rows.IsExpanded(pRow) Then
                    pGrid.Rows.Expand(pRow)
                End If
                Dim i As Integer = pRow
                While i < pGrid.Rows.Count
                    If pGrid.Rows.GetParent(i) = pRow Then
                        SelectGridRow_Recurs(pGrid, i, pSelected)
                    End If
                    i += 1
                End While
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' fonction de conversion du contenu d'un T-SQL Recordset en datatable
    ''' </summary>
    ''' <param name="pTb"></param>
    ''' <returns>a datatable</returns>
    ''' <remarks></remarks>
    Public Shared Function RecordsetToDatatable(ByVal pTb As SAPbobsCOM.Recordset) As Data.DataTable
        'init pour stocker les données
        Dim oDtData As New Data.DataTable
        Dim oDtColumn As Data.DataColumn
        Dim oField As SAPbobsCOM.Field
        Dim oFields As SAPbobsCOM.Fields
        oFields = pTb.Fields
        'creation des columns de la datatable
        For i As Integer = 0 To oFields.Count - 1
            oField = oFields.Item(i)
            oDtColumn = New System.Data.DataColumn(oField.Name)
            ' Field types not listed keep the column's default String type. Duplicate field names
            ' make Columns.Add throw.
            Select Case oField.Type
                Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                    oDtColumn.DataType = GetType(String)
                Case SAPbobsCOM.BoFieldTypes.db_Numeric, SAPbobsCOM.BoFieldTypes.db_Float
                    oDtColumn.DataType = GetType(Double)
                Case SAPbobsCOM.BoFieldTypes.db_Date
                    oDtColumn.DataType = GetType(Date)
            End Select
            oDtData.Columns.Add(oDtColumn)
        Next
        ' Reading restarts at the first record whatever the current position, and the recordset is
        ' left at EoF. An empty result yields a table with columns and no rows.
        pTb.MoveFirst()
        Dim oRow As Data.DataRow
        While Not pTb.EoF
            oRow = oDtData.NewRow
            For i As Integer = 0 To oFields.Count - 1
                oField = oFields.Item(i)
                oRow(oField.Name) = oField.Value
            Next
            oDtData.Rows.Add(oRow)
            pTb.MoveNext()
        End While
        RecordsetToDatatable = oDtData
    End Function

    ''' <summary>
    ''' fonction de conversion du contenu d'une grille SBO en datatable
    ''' </summary>
    ''' <param name="pGrid"></param>
    ''' <returns>a datatable</returns>
    ''' <remarks></remarks>
    Public Shared Function GridToDataTable(ByRef pGrid As SAPbouiCOM.Grid) As Data.DataTable
        'init pour stocker les données
        Dim oDtData As New Data.DataTable
        Dim oDtColumn As Data.DataColumn
        Dim oSAPDT As SAPbouiCOM.DataTable = pGrid.DataTable
        ' These are last indices; an empty grid gives -1 and the loops do not run.
        Dim lastCol As Integer = oSAPDT.Columns.Count - 1
        Dim lastRow As Integer = oSAPDT.Rows.Count - 1
        Dim i, j As Integer
        'creation des columns de la datatable
        For i = 0 To lastCol
            oDtColumn = New System.Data.DataColumn(oSAPDT.Columns.Item(i).Name)
            Select Case oSAPDT.Columns.Item(i).Type
                Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, SAPbouiCOM.BoFieldsType.ft_Text
                    oDtColumn.DataType = GetType(String)
                Case SAPbouiCOM.BoFieldsType.ft_Float, SAPbouiCOM.BoFieldsType.ft_Quantity, SAPbouiCOM.BoFieldsType.ft_Price, SAPbouiCOM.BoFieldsType.ft_Rate,
                    SAPbouiCOM.BoFieldsType.ft_Measure, SAPbouiCOM.BoFieldsType.ft_Sum, SAPbouiCOM.BoFieldsType.ft_Percent
                    oDtColumn.DataType = GetType(Double)
                Case SAPbouiCOM.BoFieldsType.ft_Integer, SAPbouiCOM.BoFieldsType.ft_ShortNumber
                    oDtColumn.DataType = GetType(Integer)
                Case SAPbouiCOM.BoFieldsType.ft_Date
                    oDtColumn.DataType = GetType(Date)
            End Select
            oDtData.Columns.Add(oDtColumn)
        Next
        'creation des lignes
        Dim oRow As Data.DataRow
        For j = 0 To lastRow
            oRow = oDtData.NewRow
            For i = 0 To lastCol
                oRow.Item(oSAPDT.Columns.Item(i).Name) = oSAPDT.GetValue(i, j)
            Next
            oDtData.Rows.Add(oRow)
        Next

        Return oDtData
    End Function

    ''' <summary>
    ''' The document passed in is changed in place and the same instance is returned. It must
    ''' contain /Application/forms/action/form, or reading its Attributes throws; only the first
    ''' such form is cleaned.
    ''' </summary>
    Public Shared Function CleanSRF(ByVal pXmlSRF As XmlDocument) As XmlDocument
        Dim oXMLContent As XmlDocument = pXmlSRF
        ' Get a reference to the attributes of the form element.
        Dim oXMLAttributsFsrfForm As XmlAttributeCollection = oXMLContent.SelectSingleNode("/Application/forms/action/form").Attributes
        'suppression de l'attribut color
        oXMLAttributsFsrfForm.RemoveNamedItem("color")

        ' Height and width are dropped only when both client sizes are present and non-empty, so
        ' the form keeps a size definition. Removing an absent attribute raises no error.
        If oXMLAttributsFsrfForm("client_height") IsNot Nothing AndAlso oXMLAttributsFsrfForm("client_height").Value <> "" AndAlso
            oXMLAttributsFsrfForm("client_width") IsNot Nothing AndAlso oXMLAttributsFsrfForm("client_width").Value <> "" Then

            'suppression de l'attribut height
            oXMLAttributsFsrfForm.RemoveNamedItem("height")
            'suppression de l'attribut width
            oXMLAttributsFsrfForm.RemoveNamedItem("width")

        End If

        oXMLAttributsFsrfForm = Nothing

        'retour de l'objet XML
        CleanSRF = oXMLContent
    End Function

    Public Shared Function LoadAndCleanSRF(ByVal pfileName As String) As XmlDocument
        Dim oXMLDocument As New XmlDocument()
        ' With no resolver, external DTDs and entities referenced by the file are not fetched
        ' during Load.
        oXMLDocument.XmlResolver = Nothing

        oXMLDocument.Load(pfileName)
        oXMLDocument = CleanSRF(oXMLDocument)

        LoadAndCleanSRF = oXMLDocument
    End Function

    Public Shared Function CheckInstall(ByVal pFichierO1UMD As String, Optional ByVal pAskUserConfirmation As Boolean = True,
            Optional ByVal pWaitForB1Notif As Boolean = True, Optional ByVal pUseB1ProgressBar As Boolean = True, Optional ByVal pUseB1StatusBar As Boolean = True,
            Optional ByVal pWinFormProgressBar As System.Windows.Forms.ProgressBar = Nothing, Optional ByVal pWinFormLabel As System.Windows.Forms.Label = Nothing) As Boolean

        Dim oUSERDEFMD As New DI.UserMetaDataDefinitionsManager()
        CheckInstall = oUSERDEFMD.DoCheckInstall(pFichierO1UMD, pAskUserConfirmation, pWaitForB1Notif, pUseB1ProgressBar, pUseB1StatusBar, pWinFormProgressBar, pWinFormLabel)
    End Function

    ''' <summary>
    ''' suppression des champs XML read-only pour l'objet demandé
    ''' </summary>
    ''' <param name="pXMLDoc">le doc XML qui vient d'être créé et qui correspond au résultat de XMLAddRow</param>
    ''' <param name="pTypeObjSBO">le type objet collection item sbo demandé, tel qu'écrit dans SBOCOM (sans le I en début de chaine)</param>
    ''' <param name="pRacineXML">PAR DEFAUT : "/BOM/BO", le point d'entree de recherche dans le XMLDOC</param>
    ''' <remarks>
    ''' </remarks>
    Public Shared Sub XMLRemoveReadOnly(ByRef pXMLDoc As XmlDocument, ByVal pTypeObjSBO As String, Optional ByVal pRacineXML As String = "/BOM/BO", Optional ByRef exclusions As ArrayList = Nothing)

        Try
            ' For example, "/BOM/BO" and "Documents" give "/BOM/BO/Documents/row"; only the first
            ' row matched is handled.
            Dim chemin As String = pRacineXML & "/" & pTypeObjSBO & "/row"
            Dim dotNetType As Type
            ' The lookup is case-insensitive and does not throw. An unknown name leaves the type
            ' Nothing, so the GetInterface call fails and the outer Catch sets LastErrorNum to -1.
            dotNetType = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)
            Dim prop As Reflection.PropertyInfo
            For Each prop In dotNetType.GetInterface("I" & pTypeObjSBO).GetProperties
                ' Properties typed as other SAPbobsCOM objects, excluding Bo* and *Enum types, are
                ' treated as child collections and handled by recursion on their type name without
                ' the prefix.
                If prop.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not prop.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not prop.PropertyType.ToString.EndsWith("Enum") Then
                    'récursivité
                    SBOTools.XMLRemoveReadOnly(pXMLDoc, prop.PropertyType.ToString.Substring("SAPbobsCOM.".Length), pRacineXML, exclusions)
                    ' A failed child leaves LastErrorNum at -1; it is reset to 0 only once this
                    ' loop has finished.
                    If LastErrorNum <> 0 Then Exit Sub
                Else
                    ' Writable properties are kept unless their name is listed in exclusions.
                    If Not prop.CanWrite OrElse (Not exclusions Is Nothing AndAlso exclusions.Contains(prop.Name)) Then
                        Try
                            ' Only the row's own child of that name is removed. If the row is
                            ' missing, the exception is ignored and nothing is removed.
                            If pXMLDoc.SelectSingleNode(chemin).SelectSingleNode(prop.Name) IsNot Nothing Then
                                pXMLDoc.SelectSingleNode(chemin).RemoveChild(pXMLDoc.SelectSingleNode(chemin).SelectSingleNode(prop.Name))
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
            LastErrorNum = 0
        Catch ex As Exception
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors du nettoyage du XML pour l'objet " & pTypeObjSBO & " cherché à la racine " & pRacineXML & " : " & ex.Message
        End Try
    End Sub


End Class
