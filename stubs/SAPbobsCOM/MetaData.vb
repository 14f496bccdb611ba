' Stand-in for the SAP Business One DI API (SAPbobsCOM): the metadata objects. They change the
' tables of the SQLite company file and keep the system rows describing them: OUTB (user
' tables), CUFD/UFD1 (user fields and their valid values), OUKD/UKD1 (keys), OUDO/UDO1 (objects).

Partial Public Class Company
    ''' <summary>A user table's real name ("@NAME") when OUTB knows it, else the name as given.</summary>
    Friend Function TableOf(name As String) As String
        If name.StartsWith("@") Then Return name.ToUpper
        Return If(Scalar("SELECT 1 FROM OUTB WHERE TableName=@p0", False, name.ToUpper) Is Nothing, name, "@" & name.ToUpper)
    End Function

    Friend Function NextId(sql As String, ParamArray args() As Object) As Integer
        Return CInt(If(Scalar(sql, False, args), -1)) + 1
    End Function
End Class

Public Interface IUserTablesMD
    Property TableName As String
    Property TableDescription As String
    Property TableType As BoUTBTableType
    Property Archivable As BoYesNoEnum
End Interface

Public Class UserTablesMD
    Inherits BO
    Implements IUserTablesMD

    Public Sub New()
        Tbl = "OUTB"
        Keys = {"TableName"}
        Cols("TableDescription=Descr,TableType=ObjectType")
    End Sub

    Public Property TableName As String = "" Implements IUserTablesMD.TableName
    Public Property TableDescription As String = "" Implements IUserTablesMD.TableDescription
    Public Property TableType As BoUTBTableType Implements IUserTablesMD.TableType
    Public Property Archivable As BoYesNoEnum Implements IUserTablesMD.Archivable

    Public Overrides Function GetByKey(key As Object, Optional key2 As Object = Nothing) As Boolean
        Return MyBase.GetByKey(CStr(key).ToUpper)
    End Function

    Public Overrides Function Add() As Integer
        Return Run(Sub()
                       TableName = TableName.ToUpper
                       If Comp.Scalar("SELECT 1 FROM OUTB WHERE TableName=@p0", False, TableName) IsNot Nothing Then Throw New Exception("Table '" & TableName & "' already exists")
                       Comp.Exec("CREATE TABLE ""@" & TableName & """ (" & {"Code NVARCHAR(50) PRIMARY KEY, Name NVARCHAR(100)",
                                 "Code NVARCHAR(50) PRIMARY KEY, Name NVARCHAR(100), DocEntry INTEGER", "Code NVARCHAR(50), LineId INTEGER, Object NVARCHAR(20)",
                                 "DocEntry INTEGER PRIMARY KEY, DocNum INTEGER", "DocEntry INTEGER, LineId INTEGER, Object NVARCHAR(20)"}(TableType) & ")")
                       Dim d = ToCols()
                       d("TblNum") = Comp.NextId("SELECT MAX(TblNum) FROM OUTB")
                       Insert(d)
                   End Sub)
    End Function

    Public Overrides Function Remove() As Integer
        Return Run(Sub()
                       Dim t = "@" & TableName.ToUpper
                       Comp.Exec("DROP TABLE """ & t & """")
                       For Each s In {"DELETE FROM OUTB WHERE TableName=@p1", "DELETE FROM CUFD WHERE TableID=@p0", "DELETE FROM UFD1 WHERE TableID=@p0",
                                      "DELETE FROM OUKD WHERE TableName=@p0", "DELETE FROM UKD1 WHERE TableName=@p0"}
                           Comp.Exec(s, t, TableName.ToUpper)
                       Next
                   End Sub)
    End Function
End Class

Public Interface IUserFieldsMD
    Property TableName As String
    Property Name As String
    Property Description As String
    Property Type As BoFieldTypes
    Property SubType As BoFldSubTypes
    Property Size As Integer
    Property EditSize As Integer
    Property DefaultValue As String
    Property Mandatory As BoYesNoEnum
    Property LinkedTable As String
    ReadOnly Property FieldID As Integer
    ReadOnly Property ValidValues As ValidValues
End Interface

''' <summary>A user field: column U_Name of the table, CUFD row, UFD1 rows for the valid values.</summary>
Public Class UserFieldsMD
    Inherits BO
    Implements IUserFieldsMD

    Public Property TableName As String = "" Implements IUserFieldsMD.TableName
    Public Property Name As String = "" Implements IUserFieldsMD.Name
    Public Property Description As String = "" Implements IUserFieldsMD.Description
    Public Property Type As BoFieldTypes Implements IUserFieldsMD.Type
    Public Property SubType As BoFldSubTypes Implements IUserFieldsMD.SubType
    Public Property Size As Integer Implements IUserFieldsMD.Size
    Public Property EditSize As Integer Implements IUserFieldsMD.EditSize
    Public Property DefaultValue As String = "" Implements IUserFieldsMD.DefaultValue
    Public Property Mandatory As BoYesNoEnum Implements IUserFieldsMD.Mandatory
    Public Property LinkedTable As String = "" Implements IUserFieldsMD.LinkedTable
    Public ReadOnly Property FieldID As Integer = -1 Implements IUserFieldsMD.FieldID
    Public ReadOnly Property ValidValues As New ValidValues Implements IUserFieldsMD.ValidValues

    Public Overrides Function GetByKey(key As Object, Optional key2 As Object = Nothing) As Boolean
        Dim r = Comp.Rows("SELECT * FROM CUFD WHERE TableID=@p0 AND FieldID=@p1", key, key2)
        If r.Count = 0 Then Return False
        Dim d = r(0)
        TableName = d("TableID")
        _FieldID = d("FieldID")
        Name = d("AliasID")
        Description = If(d("Descr"), "")
        Type = Math.Max(0, "AMNDB".IndexOf(CStr(d("TypeID"))))
        SubType = If(CStr(d("EditType")) = "", 0, AscW(CStr(d("EditType"))))
        Size = If(d("SizeID"), 0)
        EditSize = If(d("EditSize"), 0)
        DefaultValue = If(d("Dflt"), "")
        Mandatory = If(CStr(d("NotNull")) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
        LinkedTable = If(d("RTable"), "")
        ValidValues.Load(Comp.Rows("SELECT FldValue AS Value, Descr AS Description FROM UFD1 WHERE TableID=@p0 AND FieldID=@p1 ORDER BY IndexID", key, key2))
        Return True
    End Function

    Private Function Sz() As Integer
        Return If(EditSize > 0, EditSize, If(Size > 0, Size, 10))
    End Function

    Private Sub Save()
        Comp.Exec("DELETE FROM CUFD WHERE TableID=@p0 AND FieldID=@p1", TableName, FieldID)
        Comp.Exec("INSERT INTO CUFD VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p6,@p7,@p8,@p9)", TableName, FieldID, Name, Description, "AMNDB".Substring(Type, 1),
                  If(SubType = 0, "", ChrW(SubType)), Sz(), DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable)
        Comp.Exec("DELETE FROM UFD1 WHERE TableID=@p0 AND FieldID=@p1", TableName, FieldID)
        For i = 0 To ValidValues.Count - 1
            ValidValues.SetCurrentLine(i)
            If ValidValues.Value <> "" Then Comp.Exec("INSERT INTO UFD1 VALUES (@p0,@p1,@p2,@p3,@p4)", TableName, FieldID, i, ValidValues.Value, ValidValues.Description)
        Next
    End Sub

    Public Overrides Function Add() As Integer
        Return Run(Sub()
                       TableName = Comp.TableOf(TableName)
                       Comp.Exec("ALTER TABLE """ & TableName & """ ADD COLUMN ""U_" & Name & """ " & {"NVARCHAR(" & Sz() & ")", "NTEXT", "INTEGER", "DATETIME", "FLOAT"}(Type) &
                                 If(DefaultValue <> "", " DEFAULT '" & DefaultValue.Replace("'", "''") & "'", ""))
                       _FieldID = Comp.NextId("SELECT MAX(FieldID) FROM CUFD WHERE TableID=@p0", TableName)
                       Save()
                   End Sub)
    End Function

    Public Overrides Function Update() As Integer
        Return Run(AddressOf Save)
    End Function

    Public Overrides Function Remove() As Integer
        Return Run(Sub()
                       Comp.Exec("ALTER TABLE """ & TableName & """ DROP COLUMN ""U_" & Name & """")
                       Comp.Exec("DELETE FROM CUFD WHERE TableID=@p0 AND FieldID=@p1", TableName, FieldID)
                       Comp.Exec("DELETE FROM UFD1 WHERE TableID=@p0 AND FieldID=@p1", TableName, FieldID)
                   End Sub)
    End Function
End Class

Public Interface IValidValues
    Property Value As String
    Property Description As String
End Interface

Public Class ValidValues
    Inherits Lines
    Implements IValidValues
    Public Property Value As String = "" Implements IValidValues.Value
    Public Property Description As String = "" Implements IValidValues.Description
End Class

Public Interface IUserKeysMD
    Property TableName As String
    Property KeyName As String
    Property Unique As BoYesNoEnum
    ReadOnly Property Elements As UserKeysMD_Elements
End Interface

''' <summary>A key: an index on the table's columns, OUKD row, UKD1 rows for the columns.</summary>
Public Class UserKeysMD
    Inherits BO
    Implements IUserKeysMD

    Public Property TableName As String = "" Implements IUserKeysMD.TableName
    Public Property KeyName As String = "" Implements IUserKeysMD.KeyName
    Public Property Unique As BoYesNoEnum Implements IUserKeysMD.Unique
    Public ReadOnly Property Elements As New UserKeysMD_Elements Implements IUserKeysMD.Elements

    Public Overrides Function Add() As Integer
        Return Run(Sub()
                       Dim t = Comp.TableOf(TableName), cols = Comp.Columns(t), names As New List(Of String)
                       For i = 0 To Elements.Count - 1
                           Elements.SetCurrentLine(i)
                           names.Add(If(cols.Contains(Elements.ColumnAlias, StringComparer.OrdinalIgnoreCase), Elements.ColumnAlias, "U_" & Elements.ColumnAlias))
                       Next
                       Comp.Exec("CREATE " & If(Unique = BoYesNoEnum.tYES, "UNIQUE ", "") & "INDEX """ & t & "_" & KeyName & """ ON """ & t & """ (""" & String.Join(""",""", names) & """)")
                       Dim id = Comp.NextId("SELECT MAX(KeyId) FROM OUKD WHERE TableName=@p0", t)
                       Comp.Exec("INSERT INTO OUKD VALUES (@p0,@p1,@p2,@p3)", t, id, KeyName, If(Unique = BoYesNoEnum.tYES, "Y", "N"))
                       For i = 0 To Elements.Count - 1
                           Elements.SetCurrentLine(i)
                           Comp.Exec("INSERT INTO UKD1 VALUES (@p0,@p1,@p2,@p3)", t, id, i, Elements.ColumnAlias)
                       Next
                   End Sub)
    End Function
End Class

Public Interface IUserKeysMD_Elements
    Property ColumnAlias As String
End Interface

Public Class UserKeysMD_Elements
    Inherits Lines
    Implements IUserKeysMD_Elements
    Public Property ColumnAlias As String = "" Implements IUserKeysMD_Elements.ColumnAlias
End Class

Public Interface IUserObjectsMD
    Property Code As String
    Property Name As String
    Property TableName As String
    ReadOnly Property ChildTables As UserObjectMD_ChildTables
End Interface

''' <summary>A user object: OUDO row, UDO1 rows for its child tables.</summary>
Public Class UserObjectsMD
    Inherits BO
    Implements IUserObjectsMD

    Public Sub New()
        Tbl = "OUDO"
        Keys = {"Code"}
        ChildTables.Tbl = "UDO1"
        ChildTables.Link = "Code"
    End Sub

    ''' <summary>
    ''' This stub keeps only the code, name, main table and child tables of a user object. The DI
    ''' API's UserObjectsMD carries many more settings, such as ObjectType and the CanFind and
    ''' CanDelete options, and these have no counterpart here.
    ''' </summary>
    Public Property Code As String = "" Implements IUserObjectsMD.Code
    Public Property Name As String = "" Implements IUserObjectsMD.Name
    Public Property TableName As String = "" Implements IUserObjectsMD.TableName
    Public ReadOnly Property ChildTables As New UserObjectMD_ChildTables Implements IUserObjectsMD.ChildTables
End Class

Public Interface IUserObjectMD_ChildTables
    Property TableName As String
End Interface

Public Class UserObjectMD_ChildTables
    Inherits Lines
    Implements IUserObjectMD_ChildTables
    Public Property TableName As String = "" Implements IUserObjectMD_ChildTables.TableName
End Class

''' <summary>The user tables of the company, in OUTB order.</summary>
Public Class UserTables
    Inherits Obj
    Private ReadOnly Comp As Company

    Friend Sub New(c As Company)
        Comp = c
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return CInt(Comp.Scalar("SELECT COUNT(*) FROM OUTB", False))
        End Get
    End Property

    Public Function Item(Index As Object) As UserTable
        Dim n = If(TypeOf Index Is String, Comp.Scalar("SELECT TableName FROM OUTB WHERE TableName=@p0", False, CStr(Index).ToUpper),
                   Comp.Scalar("SELECT TableName FROM OUTB ORDER BY TblNum LIMIT 1 OFFSET @p0", False, CInt(Index)))
        If n Is Nothing Then Throw New IndexOutOfRangeException("User table not found: " & Index.ToString)
        Dim t As New UserTable(n)
        t.Init(Comp, 0)
        Return t
    End Function
End Class

Public Interface IUserTable
    ReadOnly Property TableName As String
    Property Code As String
    Property Name As String
    ReadOnly Property UserFields As UserFields
End Interface

''' <summary>The rows of a user table "@NAME".</summary>
Public Class UserTable
    Inherits BO
    Implements IUserTable

    Friend Sub New(name As String)
        Keys = {"Code"}
        Tbl = "@" & name
        _TableName = name
    End Sub

    Public ReadOnly Property TableName As String Implements IUserTable.TableName
    Public Property Code As String = "" Implements IUserTable.Code
    Public Property Name As String = "" Implements IUserTable.Name
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IUserTable.UserFields
End Class
