' Stand-in for the SAP Business One DI API (SAPbobsCOM): SBObob, the company services, the
' permission tree, query categories, user queries and formatted searches (OUPT, OQCN, OUQR, CSHS).

Public Interface ISBObob
    Function Format_MoneyToString(Money As Double, Precision As BoMoneyPrecisionTypes) As Recordset
    Function GetItemPrice(CardCode As String, ItemCode As String, Amount As Double, [Date] As Date) As Recordset
    Function GetSystemPermission(UserCode As String, PermissionID As String) As Recordset
    Function GetFieldValidValues(TableName As String, FieldName As String) As Recordset
    Function ConvertEnumValueToValidValue(EnumName As String, EnumValue As Integer) As String
    Function ConvertValidValueToEnumValue(EnumName As String, ValidValue As String) As Integer
End Interface

''' <summary>Valid values of enums: see EnumValues.</summary>
Public Class SBObob
    Inherits Obj
    Implements ISBObob

    Friend Comp As Company

    Private Function Query(sql As String, ParamArray args() As Object) As Recordset
        Dim rs As New Recordset With {.Comp = Comp}
        rs.Query(sql, args)
        Return rs
    End Function

    Public Function Format_MoneyToString(Money As Double, Precision As BoMoneyPrecisionTypes) As Recordset Implements ISBObob.Format_MoneyToString
        ' Precision is ignored here: the amount always comes back with a point and two to six
        ' decimals. The DI API instead formats it by the company's display settings for that
        ' precision.
        Return Query("SELECT @p0", Money.ToString("0.00####", Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>Price and currency of the item in the partner's price list (1 without partner).</summary>
    Public Function GetItemPrice(CardCode As String, ItemCode As String, Amount As Double, [Date] As Date) As Recordset Implements ISBObob.GetItemPrice
        ' Amount and Date are ignored, and only the partner's price list is read (list 1 when the
        ' partner is unknown). The DI API also applies special, period and volume prices.
        Return Query("SELECT Price, Currency FROM ITM1 WHERE ItemCode=@p0 AND PriceList=ISNULL((SELECT ListNum FROM OCRD WHERE CardCode=@p1),1)", ItemCode, CardCode)
    End Function

    Public Function GetSystemPermission(UserCode As String, PermissionID As String) As Recordset Implements ISBObob.GetSystemPermission
        Return Query("SELECT ISNULL((SELECT Permission FROM USR3 WHERE UserCode=@p0 AND PermId=@p1),@p2)", UserCode, PermissionID, CInt(BoPermission.boper_None))
    End Function

    Public Function GetFieldValidValues(TableName As String, FieldName As String) As Recordset Implements ISBObob.GetFieldValidValues
        Return Query("SELECT T1.FldValue, T1.Descr FROM CUFD T0 JOIN UFD1 T1 ON T1.TableID=T0.TableID AND T1.FieldID=T0.FieldID WHERE T0.TableID=@p0 AND 'U_'||T0.AliasID=@p1 ORDER BY T1.IndexID",
                     TableName, If(FieldName.StartsWith("U_"), FieldName, "U_" & FieldName))
    End Function

    Public Function ConvertEnumValueToValidValue(EnumName As String, EnumValue As Integer) As String Implements ISBObob.ConvertEnumValueToValidValue
        Return Letter([Enum].ToObject(Type.GetType("SAPbobsCOM." & EnumName.Replace("SAPbobsCOM.", ""), True, True), EnumValue))
    End Function

    Public Function ConvertValidValueToEnumValue(EnumName As String, ValidValue As String) As Integer Implements ISBObob.ConvertValidValueToEnumValue
        Return FromLetter(Type.GetType("SAPbobsCOM." & EnumName.Replace("SAPbobsCOM.", ""), True, True), ValidValue)
    End Function
End Class

Public Class CompanyService
    Inherits Obj
    Friend Comp As Company

    Public Function GetBusinessService(type As ServiceTypes) As Object
        ' The type is ignored and a series service is always returned. The DI API returns the
        ' service of the requested type.
        Return New SeriesService With {.Comp = Comp}
    End Function

    Public Function GetGeneralService(code As String) As GeneralService
        Return New GeneralService With {.Comp = Comp, .Code = code}
    End Function
End Class

Public Interface ISeriesService
    Function GetDataInterface(type As SeriesServiceDataInterfaces) As Object
    Function GetDefaultSeries(params As DocumentTypeParams) As Series
End Interface

''' <summary>The default series of a document type is ONNM.DfltSeries.</summary>
Public Class SeriesService
    Inherits Obj
    Implements ISeriesService
    Friend Comp As Company

    Public Function GetDataInterface(type As SeriesServiceDataInterfaces) As Object Implements ISeriesService.GetDataInterface
        Return If(type = SeriesServiceDataInterfaces.ssdiSeries, New Series, CObj(New DocumentTypeParams))
    End Function

    Public Function GetDefaultSeries(params As DocumentTypeParams) As Series Implements ISeriesService.GetDefaultSeries
        Return New Series With {.Series = CInt(Comp.Scalar("SELECT DfltSeries FROM ONNM WHERE ObjectCode=@p0", False, params.Document))}
    End Function
End Class

Public Interface ISeries
    Property Series As Integer
End Interface

Public Class Series
    Inherits Obj
    Implements ISeries
    Public Property Series As Integer Implements ISeries.Series
End Class

Public Interface IDocumentTypeParams
    Property Document As String
End Interface

Public Class DocumentTypeParams
    Inherits Obj
    Implements IDocumentTypeParams
    Public Property Document As String = "" Implements IDocumentTypeParams.Document
End Class

Public Interface IGeneralService
    Function GetDataInterface(type As GeneralServiceDataInterfaces) As Object
    Sub Add(data As GeneralData)
End Interface

''' <summary>The data of the user object Code: rows of its table and of its child tables.</summary>
Public Class GeneralService
    Inherits Obj
    Implements IGeneralService
    Friend Comp As Company, Code As String

    Public Function GetDataInterface(type As GeneralServiceDataInterfaces) As Object Implements IGeneralService.GetDataInterface
        ' The type is ignored and empty general data is always returned. The DI API returns the
        ' data interface asked for, such as general data params.
        Return New GeneralData
    End Function

    Public Sub Add(data As GeneralData) Implements IGeneralService.Add
        Ins(Comp.Scalar("SELECT TableName FROM OUDO WHERE Code=@p0", False, Code), data.Values)
        For Each kv In data.Children
            For i = 0 To kv.Value.Items.Count - 1
                Dim d As New Dictionary(Of String, Object)(kv.Value.Items(i).Values) From {{"Code", data.Values("Code")}, {"LineId", i + 1}}
                Ins(kv.Key, d)
            Next
        Next
    End Sub

    Private Sub Ins(table As String, d As Dictionary(Of String, Object))
        Comp.Exec("INSERT INTO ""@" & table & """ (""" & String.Join(""",""", d.Keys) & """) VALUES (" & String.Join(",", d.Keys.Select(Function(k, i) "@p" & i)) & ")", d.Values.ToArray)
    End Sub
End Class

Public Interface IGeneralData
    Sub SetProperty(Name As String, Value As Object)
    Function GetProperty(Name As String) As Object
    Function Child(Name As String) As GeneralDataCollection
End Interface

Public Class GeneralData
    Inherits Obj
    Implements IGeneralData
    Friend Values As New Dictionary(Of String, Object)
    Friend Children As New Dictionary(Of String, GeneralDataCollection)

    Public Sub SetProperty(Name As String, Value As Object) Implements IGeneralData.SetProperty
        Values(Name) = Value
    End Sub

    Public Function GetProperty(Name As String) As Object Implements IGeneralData.GetProperty
        Return Values(Name)
    End Function

    Public Function Child(Name As String) As GeneralDataCollection Implements IGeneralData.Child
        If Not Children.ContainsKey(Name) Then Children(Name) = New GeneralDataCollection
        Return Children(Name)
    End Function
End Class

Public Interface IGeneralDataCollection
    Function Add() As GeneralData
End Interface

Public Class GeneralDataCollection
    Inherits Obj
    Implements IGeneralDataCollection
    Friend Items As New List(Of GeneralData)

    Public Function Add() As GeneralData Implements IGeneralDataCollection.Add
        Items.Add(New GeneralData)
        Return Items.Last
    End Function
End Class

Public Interface IUserPermissionTree
    Property PermissionID As String
    Property Name As String
    Property ParentID As String
    Property Options As BoUPTOptions
    ReadOnly Property UserPermissionForms As UserPermissionForms
End Interface

Public Class UserPermissionTree
    Inherits BO
    Implements IUserPermissionTree

    Public Sub New()
        Tbl = "OUPT"
        Keys = {"PermissionID"}
        Cols("PermissionID=PermId")
    End Sub

    Public Property PermissionID As String = "" Implements IUserPermissionTree.PermissionID
    Public Property Name As String = "" Implements IUserPermissionTree.Name
    Public Property ParentID As String = "" Implements IUserPermissionTree.ParentID
    Public Property Options As BoUPTOptions Implements IUserPermissionTree.Options
    Public ReadOnly Property UserPermissionForms As New UserPermissionForms Implements IUserPermissionTree.UserPermissionForms
End Class

Public Interface IUserPermissionForms
    Property FormType As String
End Interface

Public Class UserPermissionForms
    Inherits Lines
    Implements IUserPermissionForms
    Public Property FormType As String = "" Implements IUserPermissionForms.FormType
End Class

Public Interface IQueryCategories
    Property Code As Integer
    Property Name As String
End Interface

Public Class QueryCategories
    Inherits BO
    Implements IQueryCategories

    Public Sub New()
        Tbl = "OQCN"
        Keys = {"Code"}
        AutoKey = True
        Cols("Code=CategoryId,Name=CatName")
    End Sub

    Public Property Code As Integer Implements IQueryCategories.Code
    Public Property Name As String = "" Implements IQueryCategories.Name
End Class

Public Interface IUserQueries
    Property InternalKey As Integer
    Property QueryCategory As Integer
    Property QueryDescription As String
    Property Query As String
End Interface

Public Class UserQueries
    Inherits BO
    Implements IUserQueries

    Public Sub New()
        Tbl = "OUQR"
        Keys = {"InternalKey", "QueryCategory"}
        AutoKey = True
        Cols("InternalKey=IntrnalKey,QueryCategory=QCategory,QueryDescription=QName,Query=QString")
    End Sub

    Public Property InternalKey As Integer Implements IUserQueries.InternalKey
    Public Property QueryCategory As Integer Implements IUserQueries.QueryCategory
    Public Property QueryDescription As String = "" Implements IUserQueries.QueryDescription
    Public Property Query As String = "" Implements IUserQueries.Query
End Class

Public Interface IFormattedSearches
    Property Index As Integer
    Property Action As BoFormattedSearchActionEnum
    Property FormID As String
    Property ItemID As String
    Property ColumnID As String
    Property QueryID As Integer
    Property ByField As BoYesNoEnum
    Property Refresh As BoYesNoEnum
    Property FieldID As String
End Interface

Public Class FormattedSearches
    Inherits BO
    Implements IFormattedSearches

    Public Sub New()
        Tbl = "CSHS"
        Keys = {"Index"}
        AutoKey = True
        Cols("Index=IndexID,Action=ActionT,ColumnID=ColID,QueryID=QueryId")
    End Sub

    Public Property Index As Integer Implements IFormattedSearches.Index
    Public Property Action As BoFormattedSearchActionEnum Implements IFormattedSearches.Action
    Public Property FormID As String = "" Implements IFormattedSearches.FormID
    Public Property ItemID As String = "" Implements IFormattedSearches.ItemID
    Public Property ColumnID As String = "-1" Implements IFormattedSearches.ColumnID
    Public Property QueryID As Integer Implements IFormattedSearches.QueryID
    Public Property ByField As BoYesNoEnum Implements IFormattedSearches.ByField
    Public Property Refresh As BoYesNoEnum Implements IFormattedSearches.Refresh
    Public Property FieldID As String = "" Implements IFormattedSearches.FieldID
End Class
