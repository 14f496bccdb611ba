' Defines the row sections a document exposes besides its header: lines, header and line expenses,
' tax and address extensions, and batch numbers. Each class binds a container of the document XML,
' a table whose columns give user-field types, and a DI API interface for property types, and
' leaves the rest to clsObjectWithRows. The tax and address extensions are paired: each structural
' call on one is repeated on the other through a Boolean overload that stops the echo, and writes
' to mapped fields are copied across. Batch numbers for one line are written into the shared
' global section, tagged with the line's index.
Imports ObsaTix.Objets

Partial Public Class XMLHelper
    ''' <summary>
    ''' Document_Lines rows; user-field types come from the QUT1 columns and property types from
    ''' IDocument_Lines.
    ''' </summary>
    Public Class clsDocumentLines : Inherits clsObjectWithRows
        Public Expenses As clsLinesAdditionalExpenses
        Public GlobalBatchNumbers As clsGlobalBatchNumbers
        Public BatchNumbers As clsLineBatchNumbers
        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/Document_Lines", "QUT1", GetType(SAPbobsCOM.IDocument_Lines))
            ' Line expenses wrap the single Document_LinesAdditionalExpenses section of the
            ' document, shared by all lines rather than split per line.
            Expenses = New clsLinesAdditionalExpenses(pDoc)
            ' Requires pDoc.Lines_BatchNumbers to be built already, which InitSousObjets ensures.
            GlobalBatchNumbers = pDoc.Lines_BatchNumbers
        End Sub

        'Lines:
        Public Function SetCurrentLineByNum(ByVal LineNum As Integer, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            ' Selects the first row whose LineNum text equals LineNum; returns False, or throws
            ' when pExceptionIfNotFound is True, if no row matches.
            Return SetCurrentLineByField("LineNum", LineNum.ToString, pExceptionIfNotFound)
        End Function
        ''' <summary>
        ''' Runs on every cursor change after the new index is stored, so each selected line gets a
        ''' fresh, uninitialised batch wrapper bound to that index.
        ''' </summary>
        Public Overrides Sub CurrentLine_Changed()
            MyBase.CurrentLine_Changed()
            BatchNumbers = New clsLineBatchNumbers(Me)
        End Sub
        ''' <summary>
        ''' Batch rows of one line, stored in the document's global BatchNumbers section and linked
        ''' to the line only through BaseLineNumber.
        ''' </summary>
        Public Class clsLineBatchNumbers
            Private _GlobalBatchNumbers As clsGlobalBatchNumbers
            ''' <summary>
            ''' The line's position at creation, not its LineNum field.
            ''' </summary>
            Private _BaseLineNumber As Object = -1
            Friend ReadOnly Property BaseLineNumber() As Integer
                Get
                    Return CInt(_BaseLineNumber)
                End Get
            End Property
            Private _Line As clsDocumentLines
            Protected ReadOnly Property Line() As clsDocumentLines
                Get
                    Return _Line
                End Get
            End Property
            Public Sub New(ByVal pLine As clsDocumentLines)
                _Line = pLine
                _GlobalBatchNumbers = _Line.Doc.Lines_BatchNumbers
                _BaseLineNumber = _Line.CurrentLine
            End Sub
            ''' <summary>
            ''' False until Add runs; before that, reads return empty text or False, and the first
            ''' SetProp adds a row.
            ''' </summary>
            Private _Initialized As Boolean = False
            ''' <summary>
            ''' Writes into the global collection's current row, which is the row Add created only
            ''' while nothing else moves that cursor.
            ''' </summary>
            Public Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
                If Not _Initialized Then Add()
                _GlobalBatchNumbers.SetProp(pProperty, pVal, pTranslateEnum, pReformatDate)
            End Sub
            ''' <summary>
            ''' An untouched line has no batch row, so no batch field counts as relevant.
            ''' </summary>
            Public Function PropValueIsRelevant(ByVal pProperty As String) As Boolean
                If Not _Initialized Then Return False
                Return _GlobalBatchNumbers.PropValueIsRelevant(pProperty)
            End Function
            Public Function GetProp(ByVal pProperty As String) As String
                If Not _Initialized Then Return ""
                Return _GlobalBatchNumbers.GetProp(pProperty)
            End Function
            Public Sub Add()
                _GlobalBatchNumbers.Add()
                _GlobalBatchNumbers.SetProp("BaseLineNumber", BaseLineNumber.ToString)
                _Initialized = True
            End Sub
            Public Property BatchNumber() As String
                Get
                    Return GetProp("BatchNumber")
                End Get
                Set(ByVal value As String)
                    SetProp("BatchNumber", value)
                End Set
            End Property
            Public Property Quantity() As String
                Get
                    Return GetProp("Quantity")
                End Get
                Set(ByVal value As String)
                    SetProp("Quantity", value)
                End Set
            End Property
        End Class

    End Class

    ''' <summary>
    ''' Header expenses in DocumentsAdditionalExpenses; user-field types come from the QUT3 columns.
    ''' </summary>
    Public Class clsAdditionalExpenses : Inherits clsObjectWithRows


        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/DocumentsAdditionalExpenses", "QUT3", GetType(SAPbobsCOM.IDocumentsAdditionalExpenses))

        End Sub
        ''' <summary>
        ''' First row whose ExpenseCode text matches, with the same found and not-found rules as
        ''' SetCurrentLineByField.
        ''' </summary>
        Public Function SetCurrentLineByExpenseCode(ByVal ExpenseCode As Integer, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            Return SetCurrentLineByField("ExpenseCode", ExpenseCode.ToString, pExceptionIfNotFound)
        End Function
        Public Property ExpenseCode() As Integer
            Get
                Return xVal(GetProp("ExpenseCode"))
            End Get
            Set(ByVal value As Integer)
                SetProp("ExpenseCode", value)
            End Set
        End Property
        Public Property LineTotal() As Double 'documents.LineTotal
            Get
                Return xVal(GetProp("LineTotal"))
            End Get
            Set(ByVal value As Double)
                ' Str always writes a period as decimal separator, whatever the current culture.
                SetProp("LineTotal", Str(value))
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Line expenses in Document_LinesAdditionalExpenses; user-field types come from the QUT2
    ''' columns.
    ''' </summary>
    Public Class clsLinesAdditionalExpenses : Inherits clsObjectWithRows
        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/Document_LinesAdditionalExpenses", "QUT2", GetType(SAPbobsCOM.IDocument_LinesAdditionalExpenses))

        End Sub
        Public Function SetCurrentLineByExpenseCode(ByVal ExpenseCode As Integer, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            Return SetCurrentLineByField("ExpenseCode", ExpenseCode.ToString, pExceptionIfNotFound)
        End Function
        Public Property ExpenseCode() As Integer
            Get
                Return xVal(GetProp("ExpenseCode"))
            End Get
            Set(ByVal value As Integer)
                SetProp("ExpenseCode", value)
            End Set
        End Property
        Public Property LineTotal() As Double 'documents.LineTotal
            Get
                Return xVal(GetProp("LineTotal"))
            End Get
            Set(ByVal value As Double)
                SetProp("LineTotal", Str(value))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Tax extension rows kept in step with AddressExtension: each structural call is repeated on
    ''' the partner, and mapped fields are copied across. Each Boolean overload, called with True,
    ''' performs only this side's base action, which keeps the partner from echoing the call back.
    ''' </summary>
    Public Class clsTaxExtension : Inherits clsObjectWithRows
        Private _AddressExtension As clsAddressExtension = Nothing
        Private _htCorresp As Hashtable = Nothing

        ''' <summary>
        ''' Creates the AddressExtension itself and passes this instance to it, so the two refer to
        ''' each other and no second TaxExtension is built.
        ''' </summary>
        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/TaxExtension", "QUT12", GetType(SAPbobsCOM.ITaxExtension))
            pDoc.AddressExtension = New clsAddressExtension(pDoc, Me)
            _AddressExtension = pDoc.AddressExtension
            _htCorresp = pDoc.htCorrespTaxAdr
        End Sub
        ''' <summary>
        ''' StreetNoS and StreetNoB are stored only on the address side: e.g. StreetNoB is written
        ''' as BillToStreetNo and nothing is stored here. Any other field is stored here first, then
        ''' copied to its mapped address field when the texts differ.
        ''' </summary>
        Public Overrides Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
            Dim DftValue As String = pVal
            If DftValue Is Nothing Then DftValue = ""
            'Gestion du cas de StreetNo et StreetNoB qui sont automatiquement égaux à StreetS et StreetB lorsque l'on est dans la table RDR12
            'N'a pas d'équivalent dans la table DLN12. Il est donc à gérer par la table RDR12 et pas par l'AddressExtension
            If pProperty.StartsWith("StreetNo", StringComparison.CurrentCultureIgnoreCase) Then
                If pProperty.EndsWith("B", StringComparison.CurrentCultureIgnoreCase) Then
                    _AddressExtension.SetProp("BillToStreetNo", DftValue, pTranslateEnum, pReformatDate)
                Else
                    _AddressExtension.SetProp("ShipToStreetNo", DftValue, pTranslateEnum, pReformatDate)
                End If
            Else
                MyBase.SetProp(pProperty, DftValue, pTranslateEnum, pReformatDate)
                'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est pertinent
                If _htCorresp.ContainsKey(pProperty) Then
                    Dim strAdrExtPropName As String = CType(_htCorresp.Item(pProperty), String)
                    ' The partner's SetProp compares back, finds the same text and stops, so a
                    ' write crosses over once; e.g. CityS "Lyon" writes ShipToCity "Lyon", which
                    ' then finds CityS already "Lyon".
                    If Not _AddressExtension.GetProp(strAdrExtPropName) = GetProp(pProperty) Then
                        'Cela evite d'entrer dans le if et un appel récursif pour rien si la valeur est la même
                        _AddressExtension.SetProp(_htCorresp.Item(pProperty), DftValue, pTranslateEnum, pReformatDate)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Adds a row here and, through the True overload, exactly one row on the address side.
        ''' </summary>
        Public Overrides Sub Add()
            MyBase.Add()

            'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est possible
            _AddressExtension.Add(True)

        End Sub
        ''' <summary>
        ''' True performs only the base add, as when the partner started the call; False behaves as
        ''' Add() and adds on the partner too.
        ''' </summary>
        Public Overloads Sub Add(ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.Add()
            Else
                Add()
            End If
        End Sub
        ''' <summary>
        ''' Deleting here also deletes the current address row, which relies on both cursors
        ''' standing on the same index.
        ''' </summary>
        Public Overrides Sub Delete()
            MyBase.Delete()

            'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est possible
            _AddressExtension.Delete(True)

        End Sub
        Public Overloads Sub Delete(ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.Delete()
            Else
                Delete()
            End If
        End Sub
        ''' <summary>
        ''' Moves the address side to the same index, keeping the pair on matching rows.
        ''' </summary>
        Public Overrides Sub SetCurrentLine(ByVal pIndex As Integer)
            MyBase.SetCurrentLine(pIndex)

            'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est possible
            _AddressExtension.SetCurrentLine(pIndex, True)

        End Sub
        Public Overloads Sub SetCurrentLine(ByVal pIndex As Integer, ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.SetCurrentLine(pIndex)
            Else
                SetCurrentLine(pIndex)
            End If
        End Sub
        ''' <summary>
        ''' Inserts at the same index on the address side so the rows stay aligned by position.
        ''' </summary>
        Public Overrides Sub InsertToIndex(ByVal pIndex As Integer)
            MyBase.InsertToIndex(pIndex)

            'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est possible
            _AddressExtension.InsertToIndex(pIndex, True)

        End Sub
        Public Overloads Sub InsertToIndex(ByVal pIndex As Integer, ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.InsertToIndex(pIndex)
            Else
                InsertToIndex(pIndex)
            End If
        End Sub
        Public Overrides Sub MoveCurrentLineToIndex(ByVal pIndex As Integer)
            MyBase.MoveCurrentLineToIndex(pIndex)

            'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est possible
            _AddressExtension.MoveCurrentLineToIndex(pIndex, True)

        End Sub
        Public Overloads Sub MoveCurrentLineToIndex(ByVal pIndex As Integer, ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.MoveCurrentLineToIndex(pIndex)
            Else
                MoveCurrentLineToIndex(pIndex)
            End If
        End Sub
        ''' <summary>
        ''' Applied to both sides, so neither keeps LineNum on rows that are not closed.
        ''' </summary>
        Public Overrides Sub RemoveAllLineNum()
            MyBase.RemoveAllLineNum()

            'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est possible
            _AddressExtension.RemoveAllLineNum(True)

        End Sub
        Public Overloads Sub RemoveAllLineNum(ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.RemoveAllLineNum()
            Else
                RemoveAllLineNum()
            End If
        End Sub
        ''' <summary>
        ''' When a row matches, the base method's SetCurrentLine call has already moved the partner;
        ''' this extra call also realigns the partner to CurrentLine when nothing matched.
        ''' </summary>
        Public Overrides Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            Dim Res As Boolean = MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)

            'Mise a jour de l'equivalent de TaxExtension dans AddressExtension si cela est possible
            _AddressExtension.SetCurrentLine(CurrentLine, True)

            Return Res
        End Function
        Public Overloads Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, ByVal pExceptionIfNotFound As Boolean, ByVal pFromAddressExtension As Boolean) As Boolean
            If pFromAddressExtension Then
                Return MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            Else
                Return SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            End If
        End Function
        Public Overrides Function SetCurrentLineBy2Fields(ByVal pField1Name As String, ByVal pField1Value As String, ByVal pField2Name As String, ByVal pField2Value As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            ' A matching row is selected through SetCurrentLine, which moves the AddressExtension row too.
            Return MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
        End Function
        Public Overloads Function SetCurrentLineBy2Fields(ByVal pField1Name As String, ByVal pField1Value As String, ByVal pField2Name As String, ByVal pField2Value As String, ByVal pExceptionIfNotFound As Boolean, ByVal pFromAddressExtension As Boolean) As Boolean
            If pFromAddressExtension Then
                Return MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            Else
                Return SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            End If
        End Function
    End Class
    ''' <summary>
    ''' Address extension rows, the mirror of clsTaxExtension using the reverse correspondence
    ''' table; both classes read user-field types from QUT12.
    ''' </summary>
    Public Class clsAddressExtension : Inherits clsObjectWithRows
        Private _TaxExtension As clsTaxExtension = Nothing
        Private _htCorresp As Hashtable = Nothing

        ''' <summary>
        ''' Without pTaxExtension it reuses or creates the document's TaxExtension; clsTaxExtension
        ''' always passes itself, so the two constructors never call each other in a loop.
        ''' </summary>
        Public Sub New(ByVal pDoc As clsDocument, Optional ByVal pTaxExtension As clsTaxExtension = Nothing)
            MyBase.New(pDoc, "/BOM/BO/AddressExtension", "QUT12", GetType(SAPbobsCOM.IAddressExtension))
            If pTaxExtension Is Nothing Then
                If pDoc.TaxExtension Is Nothing Then
                    pDoc.TaxExtension = New clsTaxExtension(pDoc)
                End If
                _TaxExtension = pDoc.TaxExtension
            Else
                _TaxExtension = pTaxExtension
            End If
            _htCorresp = pDoc.htCorrespAdrTax
        End Sub
        ''' <summary>
        ''' Writes here, then copies to the mapped tax field when the texts differ, e.g. ShipToCity
        ''' sets CityS; names absent from htCorrespAdrTax, such as BillToStreetNo, stay on this side
        ''' only.
        ''' </summary>
        Public Overrides Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
            MyBase.SetProp(pProperty, pVal, pTranslateEnum, pReformatDate)
            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est pertinent
            If _htCorresp.ContainsKey(pProperty) Then
                Dim strTaxExtPropName As String = CType(_htCorresp.Item(pProperty), String)
                If Not _TaxExtension.GetProp(strTaxExtPropName) = GetProp(pProperty) Then
                    'Cela evite d'entrer dans le if et un appel récursif pour rien si la valeur est la même
                    _TaxExtension.SetProp(_htCorresp.Item(pProperty), pVal, pTranslateEnum, pReformatDate)
                End If
            End If

        End Sub
        ''' <summary>
        ''' Adds one row here and one on the tax side through its True overload.
        ''' </summary>
        Public Overrides Sub Add()
            MyBase.Add()

            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est possible
            _TaxExtension.Add(True)

        End Sub
        Public Overloads Sub Add(ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.Add()
            Else
                Add()
            End If
        End Sub
        Public Overrides Sub Delete()
            MyBase.Delete()

            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est possible
            _TaxExtension.Delete(True)

        End Sub
        ''' <summary>
        ''' True performs only the base delete, used when the tax side started the call.
        ''' </summary>
        Public Overloads Sub Delete(ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.Delete()
            Else
                Delete()
            End If
        End Sub
        ''' <summary>
        ''' Keeps the tax side on the same index as this side.
        ''' </summary>
        Public Overrides Sub SetCurrentLine(ByVal pIndex As Integer)
            MyBase.SetCurrentLine(pIndex)

            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est possible
            _TaxExtension.SetCurrentLine(pIndex, True)

        End Sub
        Public Overloads Sub SetCurrentLine(ByVal pIndex As Integer, ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.SetCurrentLine(pIndex)
            Else
                SetCurrentLine(pIndex)
            End If
        End Sub
        Public Overrides Sub InsertToIndex(ByVal pIndex As Integer)
            MyBase.InsertToIndex(pIndex)

            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est possible
            _TaxExtension.InsertToIndex(pIndex, True)

        End Sub
        Public Overloads Sub InsertToIndex(ByVal pIndex As Integer, ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.InsertToIndex(pIndex)
            Else
                InsertToIndex(pIndex)
            End If
        End Sub
        ''' <summary>
        ''' The tax side moves its own current row to the same index, so both orders stay equal.
        ''' </summary>
        Public Overrides Sub MoveCurrentLineToIndex(ByVal pIndex As Integer)
            MyBase.MoveCurrentLineToIndex(pIndex)

            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est possible
            _TaxExtension.MoveCurrentLineToIndex(pIndex, True)

        End Sub
        Public Overloads Sub MoveCurrentLineToIndex(ByVal pIndex As Integer, ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.MoveCurrentLineToIndex(pIndex)
            Else
                MoveCurrentLineToIndex(pIndex)
            End If
        End Sub
        ''' <summary>
        ''' Applied to both sides, so LineNum is stripped from the matching tax rows too.
        ''' </summary>
        Public Overrides Sub RemoveAllLineNum()
            MyBase.RemoveAllLineNum()

            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est possible
            _TaxExtension.RemoveAllLineNum(True)

        End Sub
        Public Overloads Sub RemoveAllLineNum(ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.RemoveAllLineNum()
            Else
                RemoveAllLineNum()
            End If
        End Sub
        ''' <summary>
        ''' Same realignment as in clsTaxExtension: the tax side ends on this side's CurrentLine
        ''' whether or not a row matched.
        ''' </summary>
        Public Overrides Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            Dim Res As Boolean = MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)

            'Mise a jour de l'equivalent de AddressExtension dans TaxExtension si cela est pertinent
            _TaxExtension.SetCurrentLine(CurrentLine, True)

            Return Res
        End Function
        Public Overloads Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, ByVal pExceptionIfNotFound As Boolean, ByVal pFromTaxExtension As Boolean) As Boolean
            If pFromTaxExtension Then
                Return MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            Else
                Return SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            End If
        End Function
        Public Overrides Function SetCurrentLineBy2Fields(ByVal pField1Name As String, ByVal pField1Value As String, ByVal pField2Name As String, ByVal pField2Value As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            ' A matching row is selected through SetCurrentLine, which moves the TaxExtension row too.
            Return MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
        End Function
        Public Overloads Function SetCurrentLineBy2Fields(ByVal pField1Name As String, ByVal pField1Value As String, ByVal pField2Name As String, ByVal pField2Value As String, ByVal pExceptionIfNotFound As Boolean, ByVal pFromTaxExtension As Boolean) As Boolean
            If pFromTaxExtension Then
                Return MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            Else
                Return SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            End If
        End Function
    End Class
    ''' <summary>
    ''' The document's global BatchNumbers section; clsLineBatchNumbers adds rows here, each tagged
    ''' with BaseLineNumber, and user-field types come from the OBTN columns.
    ''' </summary>
    Public Class clsGlobalBatchNumbers : Inherits clsObjectWithRows
        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/BatchNumbers", "OBTN", GetType(SAPbobsCOM.IBatchNumbers))
        End Sub
    End Class
End Class
