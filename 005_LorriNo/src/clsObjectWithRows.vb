' Base for every repeated row section of the document XML: it keeps a cursor on one row element of
' a container and reads, writes and marks fields on that row. A subclass supplies the container
' XPath, a table whose columns give user-field types, and a DI API interface whose properties give
' enum and date types. Each field access first selects row 0, creating it in an empty container,
' when no row is current. Every cursor change calls the overridable CurrentLine_Changed hook, and
' the structural methods are overridable so paired sections can repeat them on a partner.
Imports System.Xml
Imports ObsaTix.Objets

Partial Public Class XMLHelper
    Public MustInherit Class clsObjectWithRows
        Protected ReadOnly Doc As clsDocument
        ''' <summary>
        ''' Container element found once by XPath at construction; the rows are its row children.
        ''' </summary>
        Protected _Rows As XmlNode
        ''' <summary>
        ''' Current row element; Nothing until a row is selected or added.
        ''' </summary>
        Protected _Row As XmlNode = Nothing
        ''' <summary>
        ''' Table whose empty query result supplies the user-field column types.
        ''' </summary>
        Protected _Table As String
        ''' <summary>
        ''' Interface reflected in SetProp to decide enum or date handling.
        ''' </summary>
        Protected _Type As Type
        '######################################################################
        'Champs UserFields
        Public UserFields As New clsObjectUserFields(Me)

        '######################################################################
        'Champs De Controle
        Public Property CurrentLine() As Integer
            Get
                Return _CurrentLine
            End Get
            Private Set(ByVal value As Integer)
                ' Any assignment, even of the same index, raises CurrentLine_Changed after the
                ' value is stored.
                _CurrentLine = value
                CurrentLine_Changed() '< Event onchange
            End Set
        End Property
        Private _CurrentLine As Integer = -1
        Public Sub New(ByVal pDoc As clsDocument, _
                       ByVal pXPath As String, _
                       ByVal pTable As String, _
                       ByVal pType As Type)
            Doc = pDoc
            _Rows = pDoc.XMLDoc.SelectSingleNode(pXPath)
            _Table = pTable
            _Type = pType
        End Sub
        ''' <summary>
        ''' Same conversions as the header SetProp, applied to the current row; here a DateTime text
        ''' that is not a date is not retried with # signs.
        ''' </summary>
        Public Overridable Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
            Static oRecordset As SAPbobsCOM.Recordset = Nothing
            Static oSBObob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            Static htDocFieldType As Hashtable = Nothing


            Dim DateVal As Date
            Dim enType As Type
            Dim DftValue As String = pVal

            If Not DftValue.Trim = "" Then
                If pProperty.StartsWith("U_") Then
                    'Date en tant que type "Date" -> on supprime le format XsdDateTime
                    If htDocFieldType Is Nothing Then htDocFieldType = New Hashtable
                    If Not htDocFieldType.ContainsKey(pProperty) Then
                        If oRecordset Is Nothing Then
                            oRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            ' The table name is quoted, and WHERE 1=2 returns the columns without
                            ' rows.
                            oRecordset.DoQuery("SELECT * FROM """ & _Table & """ WHERE 1=2")
                        End If
                        htDocFieldType.Add(pProperty, oRecordset.Fields.Item(pProperty).Type)
                    End If
                    If pReformatDate AndAlso CInt(htDocFieldType.Item(pProperty)) = SAPbobsCOM.BoFieldTypes.db_Date Then
                        DateVal = CDate(DftValue)
                        If Not (DateVal = New Date(1899, 12, 30)) AndAlso Not (CDate(DftValue) = New Date) Then
                            DftValue = Date2Str(CDate(DftValue))
                        Else
                            DftValue = ""
                        End If
                    End If
                ElseIf pTranslateEnum AndAlso _Type.GetProperty(pProperty).PropertyType.Name.EndsWith("Enum") Then
                    enType = Type.GetType("SAPbobsCOM." & _Type.GetProperty(pProperty).PropertyType.Name & ",Interop.SAPbobsCOM", False, True)
                    Try
                        DftValue = System.Enum.GetName(enType, oSBObob.ConvertValidValueToEnumValue(_Type.GetProperty(pProperty).PropertyType.Name, DftValue))
                    Catch ex As Exception
                        AddLog("XMLHelper.clsDocument.SetProp(" & pProperty & "," & pVal & ") : ConvertValidValueToEnumValue a échoué, on considère que c'est une EnumValue qui a été transmise ; pour de meilleurs performance, systématiquement envoyer la valeur présente en base et non la valeur de la EnumValue. (" & ex.Message & ")", 1)
                        DftValue = System.Enum.GetName(enType, CInt(DftValue))
                    End Try
                ElseIf pReformatDate AndAlso _Type.GetProperty(pProperty).PropertyType.Name = "DateTime" Then
                    DateVal = CDate(DftValue)
                    If Not (DateVal = New Date(1899, 12, 30)) AndAlso Not (CDate(DftValue) = New Date) Then
                        DftValue = Date2Str(CDate(DftValue))
                    Else
                        DftValue = ""
                    End If
                End If
            End If
            ' Writing with no current row selects row 0, adding it first when the container is
            ' empty.
            If _Row Is Nothing Then SetCurrentLine(0)

            Dim Xnode As XmlNode = _Row.Item(pProperty)
            If Xnode Is Nothing Then
                Xnode = Doc.XMLDoc.CreateNode(XmlNodeType.Element, pProperty, "")
                Xnode.InnerText = DftValue
                _Row.AppendChild(Xnode)
            Else
                Xnode.InnerText = DftValue
            End If
            Xnode.Attributes.RemoveAll()
            Xnode.Attributes.Append(Doc.XMLDoc.CreateAttribute(clsDocument.RelevantAttributeName))
            Xnode.Attributes(clsDocument.RelevantAttributeName).Value = "TRUE"
        End Sub
        ''' <summary>
        ''' Same rule as the header: True only for a field written through SetProp since the last
        ''' load.
        ''' </summary>
        Public Function PropValueIsRelevant(ByVal pProperty As String) As Boolean
            With Doc

                If _Row Is Nothing Then SetCurrentLine(0)
                Dim Xnode As XmlNode = _Row.Item(pProperty)
                If Xnode Is Nothing Then
                    Return False
                Else
                    If Xnode.Attributes(clsDocument.RelevantAttributeName) Is Nothing OrElse _
                       Not Xnode.Attributes(clsDocument.RelevantAttributeName).Value = "TRUE" Then
                        Return False
                    End If
                End If
                Return True
            End With
        End Function
        ''' <summary>
        ''' Returns the raw text, without the HTML decoding and enum parsing done by the header
        ''' GetProp.
        ''' </summary>
        Public Function GetProp(ByVal pProperty As String) As String
            With Doc

                If _Row Is Nothing Then SetCurrentLine(0)
                Dim Xnode As XmlNode = _Row.Item(pProperty)
                If Xnode Is Nothing Then
                    Return ""
                Else
                    Return Xnode.InnerText
                End If
            End With
        End Function
        Public Function PropExists(ByVal pProperty As String) As Boolean
            If _Row Is Nothing Then SetCurrentLine(0)
            If _Row.Item(pProperty) Is Nothing Then Return False
            Return True
        End Function
        Public Sub RemoveProp(ByVal pProperty As String)
            If _Row Is Nothing Then SetCurrentLine(0)
            If PropExists(pProperty) Then
                _Row.RemoveChild(_Row.Item(pProperty))
            End If
        End Sub
        Public Overridable Sub CurrentLine_Changed() 'Event
        End Sub
        ''' <summary>
        ''' Appends an empty row and makes it current; CurrentLine is set through the property so
        ''' the hook runs.
        ''' </summary>
        Public Overridable Sub Add()
            _Row = Doc.XMLDoc.CreateNode(XmlNodeType.Element, "row", "")
            _Rows.AppendChild(_Row)
            CurrentLine = Count() - 1
        End Sub
        ''' <summary>
        ''' Removes the current row and keeps the same index, or the last one: e.g. with three rows,
        ''' deleting index 2 leaves index 1 current, and deleting index 0 puts the former row 1 at
        ''' index 0.
        ''' </summary>
        Public Overridable Sub Delete()
            _Rows.RemoveChild(_Row)
            CurrentLine = Min(_CurrentLine, Count() - 1)
            _Row = _Rows.SelectNodes("row").Item(_CurrentLine)
        End Sub
        Public Overridable Function Count() As Integer
            Return _Rows.SelectNodes("row").Count
        End Function
        ''' <summary>
        ''' Index 0 on an empty container adds the first row through the overridable Add, so a
        ''' paired section adds a row on its partner too.
        ''' </summary>
        Public Overridable Sub SetCurrentLine(ByVal pIndex As Integer)
            If pIndex = 0 AndAlso Count() = 0 Then Add()
            _Row = _Rows.SelectNodes("row").Item(pIndex)
            CurrentLine = pIndex
        End Sub
        ''' <summary>
        ''' Linear search for the first row whose pFieldName text equals pFieldValue exactly; rows
        ''' lacking the field are passed over. Any error, including the not-found exception, is
        ''' rethrown wrapped with the field and value in its message.
        ''' </summary>
        Public Overridable Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            Dim i As Integer = 0, Found As Boolean = False, Xnode As XmlNode
            Try
                While i < Count() AndAlso Not Found
                    Xnode = _Rows.SelectNodes("row").Item(i).Item(pFieldName)
                    If Not Xnode Is Nothing Then Found = (Xnode.InnerText = pFieldValue)
                    If Not Found Then
                        i += 1
                    End If
                End While
                If Found Then
                    SetCurrentLine(i)
                    Return True
                Else
                    If pExceptionIfNotFound Then Throw New Exception("Not found")
                    Return False
                End If
            Catch Ex As Exception
                Throw New Exception(pFieldName & " " & pFieldValue & " not found : " & Ex.Message & Ex.StackTrace, Ex)
            End Try
        End Function
        ''' <summary>
        ''' Like SetCurrentLineByField, but both fields must be present and equal on the same row.
        ''' </summary>
        Public Overridable Function SetCurrentLineBy2Fields(ByVal pField1Name As String, ByVal pField1Value As String, ByVal pField2Name As String, ByVal pField2Value As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            Dim i As Integer = 0, Found As Boolean = False, Xnode As XmlNode
            Try
                While i < Count() AndAlso Not Found
                    Xnode = _Rows.SelectNodes("row").Item(i).Item(pField1Name)
                    If Not Xnode Is Nothing Then Found = (Xnode.InnerText = pField1Value)
                    If Found Then
                        Xnode = _Rows.SelectNodes("row").Item(i).Item(pField2Name)
                        If Xnode Is Nothing Then
                            Found = False
                        Else
                            Found = (Xnode.InnerText = pField2Value)
                        End If
                    End If
                    If Not Found Then
                        i += 1
                    End If
                End While
                If Found Then
                    SetCurrentLine(i)
                    Return True
                Else
                    If pExceptionIfNotFound Then Throw New Exception("Not found")
                    Return False
                End If
            Catch Ex As Exception
                Throw New Exception(pField1Name & "=" & pField1Value & " + " & pField2Name & "=" & pField2Value & "  not found : " & Ex.Message & Ex.StackTrace, Ex)
            End Try
        End Function
        ''' <summary>
        ''' Positions count all child nodes of the container, and the removal shifts later rows
        ''' first: e.g. rows A,B,C with A current, moving to 2 leaves B,C, finds no node at 2 and
        ''' appends, giving B,C,A; moving C to 0 gives C,A,B.
        ''' </summary>
        Public Overridable Sub MoveCurrentLineToIndex(ByVal pIndex As Integer)
            Dim Node As XmlNode = _Rows.RemoveChild(_Rows.ChildNodes.Item(_CurrentLine))
            _Rows.InsertBefore(Node, _Rows.ChildNodes.Item(pIndex))
            CurrentLine = pIndex
        End Sub
        ''' <summary>
        ''' The new row goes before the node at pIndex, or at the end when pIndex equals the count,
        ''' and becomes current.
        ''' </summary>
        Public Overridable Sub InsertToIndex(ByVal pIndex As Integer)
            _Row = Doc.XMLDoc.CreateNode(XmlNodeType.Element, "row", "")
            _Rows.InsertBefore(_Row, _Rows.ChildNodes.Item(pIndex))
            CurrentLine = pIndex
        End Sub

        ''' <summary>
        ''' Strips LineNum from every row except those whose LineStatus is bost_Close, and leaves
        ''' the cursor on the last row.
        ''' </summary>
        Public Overridable Sub RemoveAllLineNum()
            Dim i As Integer
            For i = 0 To Me.Count - 1
                Me.SetCurrentLine(i)
                If Not Me.GetProp("LineStatus") = "bost_Close" Then
                    Me.RemoveProp("LineNum")
                End If
            Next
        End Sub
    End Class

End Class
