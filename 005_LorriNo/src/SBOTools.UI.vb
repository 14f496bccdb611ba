' Provides helpers for SAP Business One UI objects: enabling menus, filling combo boxes and grid
' combo columns from SQL queries, reading grid row collapse levels, saving and restoring grid
' column widths, and copying a System.Data.DataTable into a form DataTable. Every combo loader
' uses the first query column as the value and the second as the description, or the first column
' for both when the query returns one column. The XML loader runs its query over an ADO connection
' kept in a shared field and sends all values as one batch-action document, while the in-line
' loaders run a DI API recordset from SBOcomp and add values one by one. The UDF wrappers only
' build a query over CUFD and UFD1 and hand it to the matching loader. The DataTable wrapper holds
' one target SBO DataTable plus an optional per-column type override map that CopyFrom checks
' before inferring types.
Option Explicit On
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Text
Imports ObsaTix

Imports ADODB

Partial Public Class SBOTools

    Partial Public Class UI
        Partial Public Class Menus

            ''' <summary>
            ''' Does nothing when the parent menu collection is Nothing. Otherwise, unless
            ''' pNoCheckIfExists is set, a UID that Exists does not find is skipped silently, so
            ''' Item is never reached for an absent menu.
            ''' </summary>
            Public Shared Sub Enable(ByVal pParentMenu As SAPbouiCOM.Menus, _
                                           ByVal pMenuUID As String, _
                                           ByVal pEnabledFlag As Boolean, _
                                           Optional ByVal pNoCheckIfExists As Boolean = False)
                If pParentMenu Is Nothing Then Exit Sub

                ' OrElse short-circuits, so Exists is not called at all when the caller asks to
                ' skip the check.
                If pNoCheckIfExists OrElse Exists(pParentMenu, pMenuUID) Then
                    pParentMenu.Item(pMenuUID).Enabled = pEnabledFlag
                End If
            End Sub

        End Class

        Public Class ComboBox

            ''' <summary>
            ''' Shared ADO connection, created on the first XML load and then reused by every later
            ''' call for any form; this class never closes it.
            ''' </summary>
            Private Shared cnx As ADODB.Connection
            Public Shared Sub LoadValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pReqSql As String, Optional ByVal pAppend As Boolean = False)
                Dim hasDescColumn As Boolean

                Dim Val As String
                Dim batchResult As String
                Dim Rec As ADODB.Recordset
                Dim Desc As String
                Dim sb As System.Text.StringBuilder

                hasDescColumn = False

                ' Lazy creation: only the first call pays for GetADOcnx.
                If cnx Is Nothing Then
                    cnx = GetADOcnx()
                End If
                Rec = cnx.Execute(pReqSql)
                ' With a one-column query such as SELECT Code FROM X, a row holding A becomes
                ' value A with description A.
                hasDescColumn = (Rec.Fields.Count > 1)

                ' Clearing happens before the batch is built and sent, so if the batch later
                ' reports errors the combo stays empty rather than keeping its old values.
                If Not pAppend Then
                    Clear(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific)
                End If

                ' The document nests an update action on the form, an update action on the item
                ' and an add action on ValidValues, so only new valid values are added to the one
                ' combo.
                sb = New StringBuilder("<?xml version=""1.0"" encoding=""UTF-16"" ?>")
                sb.Append("<Application>")
                sb.Append("<forms><action type=""update"">")
                sb.Append("<form uid=""" & pFormUID & """>")
                sb.Append("<items><action type=""update"">")
                sb.Append("<item uid=""" & pItemUID & """>")
                sb.Append("<specific><ValidValues><action type=""add"">")

                While Not Rec.EOF

                    Val = Rec.Fields(0).Value
                    If hasDescColumn Then
                        Desc = Objets.GetStr(Rec.Fields(1).Value, False)
                    Else
                        Desc = Objets.GetStr(Rec.Fields(0).Value, False)
                    End If

                    ' Both value and description go through StrCleanXML because they are placed
                    ' inside double-quoted attributes.
                    sb.Append("<ValidValue value=""" & Objets.StrCleanXML(Val) & """ description=""" & Objets.StrCleanXML(Desc) & """ />")
                    Rec.MoveNext()

                End While

                sb.Append("</action></ValidValues></specific>")
                sb.Append("</item>")
                sb.Append("</action></items>")
                sb.Append("</form>")
                sb.Append("</action></forms>")
                sb.Append("</Application>")

                SBOApp.LoadBatchActions(sb.ToString())
                batchResult = SBOApp.GetLastBatchResults
                ' Success is detected by removing every space from the batch result and looking
                ' for an empty errors element. For example, a result containing <result> <errors
                ' /> </result> matches. Any other result writes the generated XML to a debug file
                ' named after the item and throws with the raw result text.
                If Not batchResult.Replace(" ", "").Contains("<result><errors/></result>") Then
                    Objets.FileWrite("c:\dbg_LoadValidValues_" & Objets.CleanNomChamp(pItemUID) & ".xml", sb.ToString, False, False, Nothing)
                    Throw New Exception("Une erreur s'est produite lors du chargement des valeurs de la combobox " & pItemUID & vbNewLine & vbNewLine & "Détails : " & vbNewLine & batchResult)
                End If

            End Sub
            ''' <summary>
            ''' Looks up the predefined values of a user-defined field by table ID and field alias,
            ''' with FldValue as value and Descr as description. Both parameters go through StrClean
            ''' before being placed inside the quoted SQL literals.
            ''' </summary>
            Public Shared Sub LoadUDFValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pTableID As String, ByVal pZUName As String, Optional ByVal pAppend As Boolean = False)
                LoadValidValuesByXML(pFormUID, pItemUID, "SELECT T2.""FldValue"" ,T2.""Descr"" FROM CUFD T1 " & _
                              "INNER JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" WHERE T1.""TableID""='" & Objets.StrClean(pTableID, False) & "' AND T1.""AliasID""='" & Objets.StrClean(pZUName, False) & "'", pAppend)

            End Sub

            ''' <summary>
            ''' Same value and description rule as the XML loader, but it runs the query through a
            ''' DI API recordset and calls ValidValues.Add once per row. Values added before a
            ''' failing row stay in the combo, and there is no batch result check.
            ''' </summary>
            Public Shared Sub LoadValidValuesByInLine(ByVal pCB As SAPbouiCOM.ComboBox, ByVal pReqSql As String, Optional ByVal pAppend As Boolean = False)
                Dim Rec As SAPbobsCOM.Recordset
                Dim Val As String
                Dim Desc As String
                Dim hasDescColumn As Boolean

                Rec = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

                hasDescColumn = False
                Rec.DoQuery(pReqSql)
                hasDescColumn = (Rec.Fields.Count > 1)

                If Not pAppend Then
                    Clear(pCB)
                End If

                While Not Rec.EoF

                    Val = Rec.Fields.Item(0).Value
                    If hasDescColumn Then
                        Desc = Rec.Fields.Item(1).Value
                    Else
                        Desc = Rec.Fields.Item(0).Value
                    End If

                    pCB.ValidValues.Add(Val, Desc)
                    Rec.MoveNext()

                End While

            End Sub

            ''' <summary>
            ''' Same CUFD and UFD1 query as LoadUDFValidValuesByXML, fed to the in-line loader
            ''' instead.
            ''' </summary>
            Public Shared Sub LoadUDFValidValuesByInLine(ByVal pCB As SAPbouiCOM.ComboBox, ByVal pTableID As String, ByVal pZUName As String, Optional ByVal pAppend As Boolean = False)
                LoadValidValuesByInLine(pCB, "SELECT T2.""FldValue"" ,T2.""Descr"" FROM CUFD T1 " & _
                              "INNER JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" WHERE T1.""TableID""='" & Objets.StrClean(pTableID, False) & "' AND T1.""AliasID""='" & Objets.StrClean(pZUName, False) & "'", pAppend)

            End Sub

            ' Vide la Combo
            Public Shared Sub Clear(ByVal pCB As SAPbouiCOM.ComboBox)
                _ClearCombo(pCB)
            End Sub

        End Class

        Public Class Grid


            ''' <summary>
            ''' Grid counterpart of the ComboBox in-line loader. It fills a ComboBoxColumn and,
            ''' unless pAppend is set, empties it first through ClearComboBoxColumn.
            ''' </summary>
            Public Shared Sub LoadValidValuesByInLine(ByVal pCB As SAPbouiCOM.ComboBoxColumn, ByVal pReqSql As String, Optional ByVal pAppend As Boolean = False)
                Dim Rec As SAPbobsCOM.Recordset
                Dim Val As String
                Dim Desc As String
                Dim hasDescColumn As Boolean

                Rec = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

                hasDescColumn = False
                Rec.DoQuery(pReqSql)
                hasDescColumn = (Rec.Fields.Count > 1)

                If Not pAppend Then
                    ClearComboBoxColumn(pCB)
                End If

                While Not Rec.EoF

                    Val = Rec.Fields.Item(0).Value
                    If hasDescColumn Then
                        Desc = Rec.Fields.Item(1).Value
                    Else
                        Desc = Rec.Fields.Item(0).Value
                    End If

                    pCB.ValidValues.Add(Val, Desc)
                    Rec.MoveNext()

                End While

            End Sub

            ''' <summary>
            ''' Same UDF query as the ComboBox wrappers, aimed at a grid combo column.
            ''' </summary>
            Public Shared Sub LoadUDFValidValuesByInLine(ByVal pCB As ComboBoxColumn, ByVal pTableID As String, ByVal pZUName As String, Optional ByVal pAppend As Boolean = False)
                LoadValidValuesByInLine(pCB, "SELECT T2.""FldValue"" ,T2.""Descr"" FROM CUFD T1 " & _
                              "INNER JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" WHERE T1.""TableID""='" & Objets.StrClean(pTableID, False) & "' AND T1.""AliasID""='" & Objets.StrClean(pZUName, False) & "'", pAppend)

            End Sub

            ''' <summary>
            ''' Permet de connaitre le nombre de niveaux replié pour une ligne donnée
            ''' </summary>
            Public Shared Function GetRowCollapseLevel(ByRef pGrid As SAPbouiCOM.Grid, Optional ByVal pRow As Integer = -1) As Integer
                ' The level is the grid's CollapseLevel minus the number of consecutive non-leaf
                ' rows starting at the target row, counted until the first leaf. Example:
                ' CollapseLevel 3, rows 5 and 6 not leaves, row 7 a leaf, pRow 5 gives 2 counted
                ' and returns 1. If no leaf follows, every remaining row is counted.
                Dim nbCollapse As Integer
                Dim row2 As Integer
                Dim row As Integer

                Try
                    nbCollapse = 0
                    ' A pRow of -1 means use the selection instead; with nothing selected the
                    ' result is -1.
                    If pRow = -1 Then
                        If pGrid.Rows.SelectedRows.Count = 0 Then
                            Return -1
                        End If

                        ' Only the first row in selection order is used when several rows are
                        ' selected.
                        row = pGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_SelectionOrder)

                        For row2 = row To pGrid.Rows.Count - 1
                            If Not pGrid.Rows.IsLeaf(row2) Then
                                nbCollapse = nbCollapse + 1
                            Else
                                Exit For
                            End If
                        Next

                        Return pGrid.CollapseLevel - nbCollapse
                    Else
                        For row2 = pRow To pGrid.Rows.Count - 1
                            If Not pGrid.Rows.IsLeaf(row2) Then
                                nbCollapse = nbCollapse + 1
                            Else
                                Exit For
                            End If
                        Next

                        Return pGrid.CollapseLevel - nbCollapse

                    End If

                Catch ex As Exception
                    ' Any failure is rethrown as a plain Exception whose message is prefixed with
                    ' the method path; the original exception type is not kept.
                    Throw New Exception("SBOTools.UI.Grid.GetRowCollapseLevel : " & ex.Message)
                End Try

            End Function

            ''' <summary>
            ''' Scans forward from iGridRow and returns the index of the first leaf row. It returns
            ''' 0 when no leaf is found, the same value as a leaf found at row 0 when scanning from
            ''' there.
            ''' </summary>
            Public Shared Function GetLeafOfRow(ByRef pGrid As SAPbouiCOM.Grid, ByVal iGridRow As Integer) As Integer

                Dim iLoop As Integer
                Try

                    For iLoop = iGridRow To pGrid.Rows.Count - 1
                        If pGrid.Rows.IsLeaf(iLoop) Then
                            Return iLoop
                        End If
                    Next

                    Return 0
                Catch ex As Exception
                    Throw New Exception("SBOTools.UI.Grid.GetLeafOfRow : " & ex.Message)
                End Try
            End Function

            ''' <summary>
            ''' Sets the same Editable flag on every grid column, in index order.
            ''' </summary>
            Public Shared Sub EditableAllColumns(ByRef pGrid As SAPbouiCOM.Grid, ByVal pVal As Boolean)

                Dim iLoop As Integer
                Try

                    For iLoop = 0 To pGrid.Columns.Count - 1
                        pGrid.Columns.Item(iLoop).Editable = pVal
                    Next
                Catch ex As Exception
                    Throw New Exception("SBOTools.UI.Grid.EnabledAllColumns : " & ex.Message)
                End Try
            End Sub

            ''' <summary>
            ''' Builds a comma-separated list of column widths in column order with no trailing
            ''' comma. The loop stops one column short and the last width is appended alone.
            ''' Example: widths 80, 120 and 60 give 80,120,60; a grid with no columns gives an empty
            ''' string.
            ''' </summary>
            Public Shared Function GetColumnsSizes(ByVal pGrid As SAPbouiCOM.Grid) As String
                Dim sz As String = ""
                Dim max As Integer
                max = pGrid.Columns.Count
                For i As Integer = 0 To max - 2
                    sz &= pGrid.Columns.Item(i).Width.ToString & ","
                Next
                If max > 0 Then
                    sz &= pGrid.Columns.Item(max - 1).Width.ToString
                End If
                Return sz
            End Function

            ''' <summary>
            ''' Reverses GetColumnsSizes: the i-th number becomes the width of column i. The string
            ''' needs at most as many numbers as the grid has columns, each convertible by CInt. An
            ''' empty string splits into one empty element, which CInt cannot convert.
            ''' </summary>
            Public Shared Sub SetColumnsSize(ByVal pGrid As SAPbouiCOM.Grid, ByVal pSizes As String)
                Dim sz() As String = pSizes.Split(","c)
                Dim max As Integer = sz.Length
                For i As Integer = 0 To max - 1
                    pGrid.Columns.Item(i).Width = CInt(sz(i))
                Next


            End Sub

        End Class

        Partial Public Class DataTable

            ''' <summary>
            ''' Maps a column name to a forced SBO field type. CopyFrom checks it before inferring a
            ''' type from the .NET column type. Keys use the default string comparer, so names must
            ''' match exactly, including case.
            ''' </summary>
            Private _SpecificColFormat As Dictionary(Of String, SAPbouiCOM.BoFieldsType) = New Dictionary(Of String, BoFieldsType)
            ''' <summary>
            ''' Target SBO DataTable. Each constructor sets it, and CopyFrom overwrites all of its
            ''' columns and rows.
            ''' </summary>
            Private oDataTable As SAPbouiCOM.DataTable

            Public Sub New(ByRef pDataTable As SAPbouiCOM.DataTable)
                Me.oDataTable = pDataTable
            End Sub
            Public Sub New(ByVal pformUID As String, ByVal pDataTableUID As String)
                ' Resolves the data table through the form's DataSources by the two UIDs given.
                Me.oDataTable = SBOforms.Item(pformUID).DataSources.DataTables.Item(pDataTableUID)
            End Sub


            ''' <summary>
            ''' The setter replaces the whole map. It must not be Nothing when CopyFrom runs, since
            ''' CopyFrom calls ContainsKey on it for every column.
            ''' </summary>
            Public Property SpecificColFormat As Dictionary(Of String, BoFieldsType)
                Set(ByVal value As Dictionary(Of String, BoFieldsType))
                    _SpecificColFormat = value
                End Set
                Get
                    Return _SpecificColFormat
                End Get
            End Property

            ''' <summary>
            ''' Permet de copier un DataTable <see cref="System.Data.DataTable"/> vers un DataTable SBO de la <see cref="DataTable"/>
            ''' </summary>
            ''' <remarks>
            ''' Les conversions de date doivent-être fait en amont.
            ''' </remarks>

            Public Sub CopyFrom(ByVal pSrc As System.Data.DataTable)
                ' Builds one XML document in two passes. The first pass picks an SBO type per
                ' source column, writes its column definition and records the type in typeSBO. The
                ' second pass formats every cell of every row according to that recorded type, so
                ' headers and cells always agree.
                Dim dr As System.Data.DataRow
                Dim sb As System.Text.StringBuilder
                Dim rowvalue As Object
                Dim i As Integer
                Dim col As System.Data.DataColumn
                Dim columnName As String
                Dim typeSBO As Dictionary(Of String, BoFieldsType)

                sb = New Text.StringBuilder
                sb.Append("<?xml version=""1.0"" encoding=""UTF-16"" ?>")
                sb.Append("<DataTable Uid=""" & oDataTable.UniqueID & """>")
                sb.Append("<Columns>")

                typeSBO = New Dictionary(Of String, BoFieldsType)

                For i = 0 To pSrc.Columns.Count - 1
                    col = pSrc.Columns(i)

                    ' Without an override, the type follows the .NET type name. Date becomes
                    ' ft_Date; Decimal, Double and Single become ft_Float; the listed integer
                    ' types become ft_Integer. Anything else, such as String, Boolean or Byte,
                    ' becomes text.
                    If Not Me.SpecificColFormat.ContainsKey(col.ColumnName) Then
                        Select Case col.DataType.ToString

                            Case GetType(Date).ToString
                                typeSBO.Add(col.ColumnName, BoFieldsType.ft_Date)
                                sb.Append("<Column Uid=""" & Objets.StrCleanXML(col.ColumnName) & """ Type=""" & CInt(BoFieldsType.ft_Date).ToString & """ MaxLength=""0""/>")

                            Case GetType(Decimal).ToString, GetType(Double).ToString, GetType(Single).ToString
                                typeSBO.Add(col.ColumnName, BoFieldsType.ft_Float)
                                sb.Append("<Column Uid=""" & Objets.StrCleanXML(col.ColumnName) & """ Type=""" & CInt(BoFieldsType.ft_Float).ToString & """ MaxLength=""0""/>")

                            ' Long and unsigned types are also declared as ft_Integer, so their
                            ' cells later go through CInt.
                            Case GetType(Integer).ToString, GetType(Short).ToString, GetType(Integer).ToString, GetType(Long).ToString, GetType(UShort).ToString, GetType(UInt32).ToString, GetType(UInt32).ToString, GetType(UInteger).ToString
                                typeSBO.Add(col.ColumnName, BoFieldsType.ft_Integer)
                                sb.Append("<Column Uid=""" & Objets.StrCleanXML(col.ColumnName) & """ Type=""" & CInt(BoFieldsType.ft_Integer).ToString & """ MaxLength=""0""/>")

                            Case Else
                                ' A MaxLength of -1 (unset) or above 254 gives ft_Text with
                                ' MaxLength 0. Otherwise the column is ft_AlphaNumeric with the
                                ' source length. Example: MaxLength 50 gives an alphanumeric
                                ' column of length 50.
                                If col.MaxLength < 0 OrElse col.MaxLength > 254 Then
                                    typeSBO.Add(col.ColumnName, BoFieldsType.ft_Text)
                                    sb.Append("<Column Uid=""" & Objets.StrCleanXML(col.ColumnName) & """ Type=""" & CInt(BoFieldsType.ft_Text).ToString & """ MaxLength=""0""/>")
                                Else
                                    typeSBO.Add(col.ColumnName, BoFieldsType.ft_AlphaNumeric)
                                    sb.Append("<Column Uid=""" & Objets.StrCleanXML(col.ColumnName) & """ Type=""" & CInt(BoFieldsType.ft_AlphaNumeric).ToString & """ MaxLength=""" & col.MaxLength.ToString & """/>")
                                End If
                        End Select

                    Else
                        typeSBO.Add(col.ColumnName, Me.SpecificColFormat(col.ColumnName))
                        ' An override column gets MaxLength 254 only when forced to
                        ' ft_AlphaNumeric and 0 for every other type. An override can also pick
                        ' types such as ft_Price or ft_Sum that the inference never produces.
                        sb.Append("<Column Uid=""" & Objets.StrCleanXML(col.ColumnName) & """ Type=""" & CInt(Me.SpecificColFormat(col.ColumnName)).ToString & """ MaxLength=""" & IIf(Me.SpecificColFormat(col.ColumnName) = BoFieldsType.ft_AlphaNumeric, "254", "0") & """/>")

                    End If
                    col = Nothing
                Next
                sb.Append("</Columns><Rows>")
                For Each dr In pSrc.Rows
                    sb.Append("<Row><Cells>")

                    For c As Integer = 0 To pSrc.Columns.Count - 1

                        columnName = pSrc.Columns(c).ColumnName
                        rowvalue = dr.Item(c)

                        ' Non-null cells are written by recorded type. Dates become yyyyMMdd
                        ' digits, all numeric decimal types become six-decimal text through xVal
                        ' and ValClean, integers go through CInt, and everything else becomes
                        ' escaped text.
                        If rowvalue IsNot DBNull.Value Then

                            Select Case typeSBO(columnName)
                                Case BoFieldsType.ft_Date
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value>" & Format(CDate(rowvalue), "yyyyMMdd") & "</Value></Cell>")

                                Case BoFieldsType.ft_Float, BoFieldsType.ft_Percent, BoFieldsType.ft_Price, _
                                     BoFieldsType.ft_Measure, BoFieldsType.ft_Rate, BoFieldsType.ft_Sum, BoFieldsType.ft_Quantity
                                    ' Example: a Double 12.5 is formatted as 12.500000 before
                                    ' ValClean is applied.
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value>" & Objets.ValClean(Format(Objets.xVal(CStr(rowvalue)), "0.000000"), False, True) & "</Value></Cell>")

                                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                                    ' CInt raises an OverflowException for Long or unsigned values
                                    ' outside the Int32 range, which stops the whole copy.
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value>" & Objets.ValClean(CInt(rowvalue), False, True) & "</Value></Cell>")

                                Case Else
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value>" & Objets.StrCleanXML(CStr(rowvalue)) & "</Value></Cell>")
                            End Select
                        Else
                            ' DBNull cells get type defaults instead of an empty value: a fixed
                            ' placeholder date, 0.000000 for decimals, 0 for integers and empty
                            ' text otherwise. A null number therefore reads back as zero.
                            Select Case typeSBO(columnName)
                                Case BoFieldsType.ft_Date
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value>18991231</Value></Cell>")

                                Case BoFieldsType.ft_Float, BoFieldsType.ft_Percent, BoFieldsType.ft_Price, _
                                     BoFieldsType.ft_Measure, BoFieldsType.ft_Rate, BoFieldsType.ft_Sum, BoFieldsType.ft_Quantity
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value>0.000000</Value></Cell>")

                                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value>0</Value></Cell>")
                                Case Else
                                    sb.Append("<Cell><ColumnUid>" & Objets.StrCleanXML(columnName) & "</ColumnUid><Value></Value></Cell>")
                            End Select


                        End If
                    Next
                    sb.Append("</Cells></Row>")
                Next
                ' Rows come out in pSrc.Rows order, with cells in source column order, matching
                ' the column definitions written earlier.
                sb.Append("</Rows></DataTable>")
                ' The whole data table, columns and rows, is replaced in one call with dt_ALL. Any
                ' &apos; entity in the built XML is turned back into a plain apostrophe before
                ' loading.
                oDataTable.LoadSerializedXML(BoDataTableXmlSelect.dt_ALL, sb.ToString().Replace("&apos;", "'"))
            End Sub

        End Class
    End Class
End Class
