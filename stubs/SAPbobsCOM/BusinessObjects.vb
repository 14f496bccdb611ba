' Stand-in for the SAP Business One DI API (SAPbobsCOM): documents, business partners, service
' contracts and equipment cards, kept in the tables of the company file named below (header and
' lines, columns named as the properties). No business rules.

Public Interface IDocuments
    ReadOnly Property DocEntry As Integer
    Property DocNum As Integer
    Property CardCode As String
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Lines As Document_Lines
End Interface

''' <summary>A document of the type given; its tables are O&lt;x&gt; and &lt;x&gt;1 (OQUT, QUT1 for a quotation).</summary>
Public Class Documents
    Inherits BO
    Implements IDocuments

    Private Const Tables As String = ",23=QUT,17=RDR,15=DLN,16=RDN,13=INV,14=RIN,22=POR,20=PDN,21=RPD,18=PCH,19=RPC,540000006=PQT,112=DRF,59=IGN,60=IGE,"

    Public Sub New(type As BoObjectTypes)
        Dim i = Tables.IndexOf("," & CInt(type) & "=")
        Dim x = If(i < 0, "", Tables.Substring(Tables.IndexOf("=", i) + 1, 3))
        Tbl = "O" & x
        Keys = {"DocEntry"}
        AutoKey = True
        Lines.Tbl = x & "1"
        Lines.Link = "DocEntry"
        DocObjectCode = type
    End Sub

    Public ReadOnly Property DocEntry As Integer Implements IDocuments.DocEntry
    Public Property DocNum As Integer Implements IDocuments.DocNum
    Public Property CardCode As String = "" Implements IDocuments.CardCode
    Public Property DocObjectCode As BoObjectTypes
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IDocuments.UserFields
    Public ReadOnly Property Lines As New Document_Lines Implements IDocuments.Lines
End Class

Public Interface IDocument_Lines
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property LineNum As Integer
    Property ItemCode As String
    Property Quantity As Double
    ReadOnly Property UserFields As UserFields
End Interface

Public Class Document_Lines
    Inherits Lines
    Implements IDocument_Lines

    Private ReadOnly Property ICount As Integer Implements IDocument_Lines.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IDocument_Lines.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IDocument_Lines.Add
        Add()
    End Sub

    Public Property LineNum As Integer Implements IDocument_Lines.LineNum
    Public Property ItemCode As String = "" Implements IDocument_Lines.ItemCode
    Public Property Quantity As Double Implements IDocument_Lines.Quantity
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IDocument_Lines.UserFields
End Class

Public Interface IBusinessPartners
    Property CardCode As String
    Property CardName As String
    ReadOnly Property UserFields As UserFields
End Interface

Public Class BusinessPartners
    Inherits BO
    Implements IBusinessPartners

    Public Sub New()
        Tbl = "OCRD"
        Keys = {"CardCode"}
    End Sub

    Public Property CardCode As String = "" Implements IBusinessPartners.CardCode
    Public Property CardName As String = "" Implements IBusinessPartners.CardName
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IBusinessPartners.UserFields
End Class

Public Interface IServiceContracts
    Property ContractID As Integer
    ReadOnly Property UserFields As UserFields
End Interface

Public Class ServiceContracts
    Inherits BO
    Implements IServiceContracts

    Public Sub New()
        Tbl = "OCTR"
        Keys = {"ContractID"}
        AutoKey = True
    End Sub

    Public Property ContractID As Integer Implements IServiceContracts.ContractID
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IServiceContracts.UserFields
End Class

Public Interface ICustomerEquipmentCards
    Property EquipmentCardNum As Integer
    ReadOnly Property UserFields As UserFields
End Interface

Public Class CustomerEquipmentCards
    Inherits BO
    Implements ICustomerEquipmentCards

    Public Sub New()
        Tbl = "OINS"
        Keys = {"EquipmentCardNum"}
        AutoKey = True
        Cols("EquipmentCardNum=insID")
    End Sub

    Public Property EquipmentCardNum As Integer Implements ICustomerEquipmentCards.EquipmentCardNum
    Public ReadOnly Property UserFields As New UserFields(Me) Implements ICustomerEquipmentCards.UserFields
End Class
