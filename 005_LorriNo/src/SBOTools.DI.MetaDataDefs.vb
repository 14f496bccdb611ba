' Reads a semicolon-separated UTF-8 definition file into the DataSet tables OUTB, CUFD, UFD1, OUKD
' and UKD1, compares those definitions with the Business One company database to find user tables,
' user fields and user keys that do not exist yet, and lists them in a confirmation dialog. The
' methods are meant to run in order: LoadDefs fills Me.ds, SearchWhatToDo reads Me.ds and appends
' to ColTablesToCreate, ColFieldsToCreate and ColIndexsToCreate, and GetUserConfirmation displays
' those three collections. SearchWhatToDo refuses to run while ds is Nothing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports System.Windows.Forms
Imports ObsaTix
Partial Public Class SBOTools
    Partial Public Class DI
        Partial Public Class UserMetaDataDefinitionsManager


            ''' <summary>
            ''' A line is used only when it splits into more than four fields, and its first field
            ''' gives its role. A TABLE line is a header whose remaining fields name columns by
            ''' position, so after "TABLE;TableName;Descr;..." field 1 of the following data lines
            ''' goes to TableName. Each data line adds one row to the table named by its first
            ''' field. A data line must come after some TABLE line, because collabs starts as
            ''' Nothing.
            ''' </summary>
            Public Sub LoadDefs(ByVal pFileName As String)
                Dim sr As New StreamReader(pFileName, System.Text.Encoding.UTF8)
                Dim ligne As String

                Dim champs() As String
                Dim dtb As DataTable
                Dim drow As DataRow
                Dim colnum As Integer
                Dim collabs As Hashtable


                collabs = Nothing
                Try
                    While Not sr.EndOfStream
                        ligne = sr.ReadLine()
                        champs = Objets.StrSplitWithDblQuote(ligne, ";")
                        ' Lines with four or fewer fields, blank lines included, are skipped
                        ' without error.
                        If champs.Length > 4 Then
                            Select Case champs(0)
                                'ajout des colonnes pour la table
                                Case "TABLE"
                                    ' Each header replaces the previous mapping, so every section
                                    ' of the file can use its own column order.
                                    collabs = New Hashtable
                                    For colnum = 1 To champs.Length - 1
                                        collabs.Add(colnum.ToString, champs(colnum))
                                    Next
                                Case "OUTB"
                                    dtb = Me.ds.Tables("OUTB")
                                    ' The row is added to the table before its values are set, so
                                    ' it stays in the table even if a later assignment throws.
                                    drow = dtb.Rows.Add()
                                    For colnum = 1 To champs.Length - 1
                                        ' Header names that are not columns of this DataTable are
                                        ' ignored, so the file may carry extra fields.
                                        If dtb.Columns.Contains(collabs(colnum.ToString())) Then
                                            ' Date columns are converted by Str2DateFr; other
                                            ' columns receive the raw string and rely on the
                                            ' DataTable's own conversion to the column type.
                                            If dtb.Columns.Item(collabs(colnum.ToString())).DataType Is GetType(DateTime) Then
                                                drow.Item(collabs(colnum.ToString())) = Objets.Str2DateFr(champs(colnum))
                                            Else
                                                drow.Item(collabs(colnum.ToString())) = champs(colnum)
                                            End If
                                        End If
                                    Next
                                ' CUFD, UFD1, OUKD and UKD1 rows are filled exactly as OUTB rows,
                                ' each into its own DataTable.
                                Case "CUFD"
                                    dtb = Me.ds.Tables("CUFD")
                                    drow = dtb.Rows.Add()
                                    For colnum = 1 To champs.Length - 1
                                        If dtb.Columns.Contains(collabs(colnum.ToString())) Then
                                            If dtb.Columns.Item(collabs(colnum.ToString())).DataType Is GetType(DateTime) Then
                                                drow.Item(collabs(colnum.ToString())) = Objets.Str2DateFr(champs(colnum))
                                            Else
                                                drow.Item(collabs(colnum.ToString())) = champs(colnum)
                                            End If
                                        End If
                                    Next
                                Case "UFD1"
                                    dtb = Me.ds.Tables("UFD1")
                                    drow = dtb.Rows.Add()
                                    For colnum = 1 To champs.Length - 1
                                        If dtb.Columns.Contains(collabs(colnum.ToString())) Then
                                            If dtb.Columns.Item(collabs(colnum.ToString())).DataType Is GetType(DateTime) Then
                                                drow.Item(collabs(colnum.ToString())) = Objets.Str2DateFr(champs(colnum))
                                            Else
                                                drow.Item(collabs(colnum.ToString())) = champs(colnum)
                                            End If
                                        End If
                                    Next
                                Case "OUKD"
                                    dtb = Me.ds.Tables("OUKD")
                                    drow = dtb.Rows.Add()
                                    For colnum = 1 To champs.Length - 1
                                        If dtb.Columns.Contains(collabs(colnum.ToString())) Then
                                            If dtb.Columns.Item(collabs(colnum.ToString())).DataType Is GetType(DateTime) Then
                                                drow.Item(collabs(colnum.ToString())) = Objets.Str2DateFr(champs(colnum))
                                            Else
                                                drow.Item(collabs(colnum.ToString())) = champs(colnum)
                                            End If
                                        End If
                                    Next
                                Case "UKD1"
                                    dtb = Me.ds.Tables("UKD1")
                                    drow = dtb.Rows.Add()
                                    For colnum = 1 To champs.Length - 1
                                        If dtb.Columns.Contains(collabs(colnum.ToString())) Then
                                            If dtb.Columns.Item(collabs(colnum.ToString())).DataType Is GetType(DateTime) Then
                                                drow.Item(collabs(colnum.ToString())) = Objets.Str2DateFr(champs(colnum))
                                            Else
                                                drow.Item(collabs(colnum.ToString())) = champs(colnum)
                                            End If
                                        End If
                                    Next
                            End Select
                        End If
                    End While
                Finally
                    ' Closing in Finally releases the file even when splitting or a value
                    ' conversion throws partway through.
                    sr.Close()
                End Try
            End Sub

            ''' <summary>
            ''' Returns True when at least one table, field or key is missing from the database. The
            ''' collections are only appended to, never cleared, here.
            ''' </summary>
            Public Function SearchWhatToDo() As Boolean
                If Me.ds Is Nothing Then Throw New Exception("UserMetaDataDefinitionsManager.SearchWhatToDo can't be called before UserMetaDataDefinitionsManager.LoadDefs !")
                Dim dt As DataTable
                Dim stlocTName As String
                Dim stlocFName As String
                Dim stlocKeyName As String
                Dim i As Integer
                Dim j As Integer
                Dim curTName As String = ""
                Dim rs As Recordset = DirectCast(SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
                Dim curFs As String = ""


                'on cherche les Tables à créer
                dt = Me.ds.Tables("OUTB")
                For i = 0 To dt.Rows.Count - 1
                    stlocTName = dt.Rows(i).Item("TableName")
                    ' An empty result from GetSelect means no matching row. The name is
                    ' upper-cased and passed through StrClean before being placed inside the
                    ' quoted SQL literal.
                    If SBOTools.GetSelect("SELECT 1 FROM OUTB WHERE ""TableName""='" & Objets.StrClean(stlocTName.ToUpper, False) & "'") = "" Then
                        'la table n'existe pas, on ajoute la commande dans la collection des tables à créer
                        Me.ColTablesToCreate.Add(stlocTName, stlocTName)
                    End If
                Next

                'on cherche les champs à créer
                dt = Me.ds.Tables("CUFD")
                ' The sort applies only to DefaultView; the loop reads dt.Rows, so rows come in
                ' file order and the column cache below is reused only while consecutive rows
                ' share a TableID.
                dt.DefaultView.Sort = "TableID, AliasID"
                For i = 0 To dt.Rows.Count - 1
                    stlocTName = dt.Rows(i).Item("TableID")
                    stlocFName = dt.Rows(i).Item("AliasID")
                    ' TableID carries the "@" prefix that ColTablesToCreate keys lack, so "@MYTAB"
                    ' matches a queued "MYTAB"; every field of a table still to be created is
                    ' queued without querying the database.
                    If Me.ColTablesToCreate.Contains(stlocTName.Replace("@", "")) Then
                        Me.ColFieldsToCreate.Add(stlocTName & "." & stlocFName)
                    Else
                        If stlocTName <> curTName Then
                            ' WHERE 1=2 returns no rows but still exposes the column list;
                            ' embedded double quotes are doubled to keep the identifier quoted.
                            rs.DoQuery("SELECT * FROM """ & stlocTName.ToUpper.Replace("""", """""") & """ WHERE 1=2")
                            Try
                                ' Replacing "/>" with ">" turns empty elements such as <U_Ref/>
                                ' into <U_Ref>, the same form the fallback below builds from
                                ' Fields, so a single Contains test works on either path.
                                curFs = rs.GetAsXML.Replace("/>", ">")
                            Catch ex As Exception
                                curFs = ""
                                For j = 0 To rs.Fields.Count - 1
                                    curFs = curFs & "<" & rs.Fields.Item(j).Name & ">"
                                Next
                            End Try

                            ' Remembering the table name avoids re-querying while the following
                            ' rows belong to the same table.
                            curTName = stlocTName
                        End If
                        ' Columns of user fields carry a "U_" prefix, so AliasID "Ref" is looked
                        ' for as "<U_Ref>".
                        If Not curFs.Contains("<U_" & stlocFName & ">") Then
                            Me.ColFieldsToCreate.Add(stlocTName & "." & stlocFName)
                        End If
                    End If
                Next


                'on cherche les Index à créer
                dt = Me.ds.Tables("OUKD")
                For i = 0 To dt.Rows.Count - 1
                    stlocTName = dt.Rows(i).Item("TableName")
                    stlocKeyName = dt.Rows(i).Item("KeyName")
                    ' Only the table name is upper-cased; the key name is compared as written in
                    ' the file.
                    If SBOTools.GetSelect("SELECT 1 FROM OUKD WHERE ""TableName""='" & Objets.StrClean(stlocTName.ToUpper, False) & "' AND ""KeyName""='" & Objets.StrClean(stlocKeyName, False) & "'") = "" Then
                        'l'Index n'existe pas, on ajoute la clé dans la collection des clés à créer
                        Me.ColIndexsToCreate.Add(stlocTName & "." & stlocKeyName)
                    End If
                Next


                ' The recordset COM object is released only after all field checks that use it are
                ' done.
                ObsaTix.Objets.ReleaseComObject(rs)

                If ColTablesToCreate.Count <= 0 AndAlso ColFieldsToCreate.Count <= 0 AndAlso ColIndexsToCreate.Count <= 0 Then Return False

                Return True
            End Function

            Public Function GetUserConfirmation(Optional ByVal pExitAddOnIfNot As Boolean = False) As Boolean
                Dim frm As New frmConfirmeMetaData()
                Dim elt As System.Windows.Forms.ListViewItem
                Dim tabName As String
                Dim fldName As String
                Dim indexName As String


                For Each tabName In ColTablesToCreate
                    elt = frm.lvElts.Items.Add("Table")
                    elt.SubItems.Add(tabName)
                Next
                For Each indexName In ColIndexsToCreate
                    If Not ColTablesToCreate.Contains(indexName.Substring(0, indexName.IndexOf(".")).Replace("@", "")) Then
                        elt = frm.lvElts.Items.Add("Index")
                        elt.SubItems.Add(indexName)
                    End If
                Next
                For Each fldName In ColFieldsToCreate
                    If Not ColTablesToCreate.Contains(fldName.Substring(0, fldName.IndexOf(".")).Replace("@", "")) Then
                        elt = frm.lvElts.Items.Add("Champs")
                        elt.SubItems.Add(fldName)
                    End If
                Next

                frm.ShowDialog()
                ' Application.Exit does not stop this method, so after the message it still
                ' returns False to the caller.
                If pExitAddOnIfNot AndAlso frm.Result <> MsgBoxResult.Ok Then
                    MsgBox("Impossible de continuer si la structure de la base n'est pas modifiée." & vbNewLine & _
                               "L'add-on va se terminer.", MsgBoxStyle.Information)
                    System.Windows.Forms.Application.Exit()
                End If
                ' True only when the dialog's Result is Ok; closing the dialog any other way
                ' counts as a refusal.
                Return frm.Result = MsgBoxResult.Ok
            End Function


        End Class
    End Class

End Class
