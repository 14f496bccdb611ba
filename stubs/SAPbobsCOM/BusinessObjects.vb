' Stand-in for the SAP Business One DI API (SAPbobsCOM): documents, business partners, service
' contracts and equipment cards. Those with a table below are kept in the company file (header
' and lines, columns named as the properties, enums by their valid values). No business rules.

Public Interface IDocuments
    ReadOnly Property DocEntry As Integer
    Property DocNum As Integer
    Property Series As Integer
    Property HandWritten As BoYesNoEnum
    Property DocumentSubType As String
    Property WareHouseUpdateType As String
    Property NumberOfInstallments As Integer
    Property CardCode As String
    Property CardName As String
    Property DocDate As Date
    Property DocDueDate As Date
    Property TaxDate As Date
    Property ShipToCode As String
    Property PayToCode As String
    Property Address As String
    Property Address2 As String
    Property ContactPersonCode As Integer
    Property SalesPersonCode As Integer
    Property PaymentMethod As String
    Property DiscountPercent As Double
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Lines As Document_Lines
    ReadOnly Property SpecialLines As Document_SpecialLines
    ReadOnly Property TaxExtension As TaxExtension
    ReadOnly Property AddressExtension As AddressExtension
End Interface

''' <summary>A document of the given type, in tables O<x> and <x>1 (OQUT and QUT1 for a quotation).</summary>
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
        ' Document lines get no LineCol, so each new line is stored with whatever LineNum the
        ' caller set, 0 by default: three added lines all get 0, whereas the DI API numbers them
        ' 0, 1 and 2.
        Lines.Tbl = x & "1"
        Lines.Link = "DocEntry"
    End Sub

    Public ReadOnly Property DocEntry As Integer Implements IDocuments.DocEntry
    Public Property DocNum As Integer Implements IDocuments.DocNum
    Public Property Series As Integer Implements IDocuments.Series
    Public Property HandWritten As BoYesNoEnum Implements IDocuments.HandWritten
    Public Property DocumentSubType As String = "" Implements IDocuments.DocumentSubType
    Public Property WareHouseUpdateType As String = "" Implements IDocuments.WareHouseUpdateType
    Public Property NumberOfInstallments As Integer Implements IDocuments.NumberOfInstallments
    Public Property CardCode As String = "" Implements IDocuments.CardCode
    Public Property CardName As String = "" Implements IDocuments.CardName
    ''' <summary>
    ''' Left unset, DocDate is stored as NULL, because BO.Db turns an empty Date into DBNull,
    ''' whereas the DI API uses the current date.
    ''' </summary>
    Public Property DocDate As Date Implements IDocuments.DocDate
    Public Property DocDueDate As Date Implements IDocuments.DocDueDate
    Public Property TaxDate As Date Implements IDocuments.TaxDate
    Public Property ShipToCode As String = "" Implements IDocuments.ShipToCode
    Public Property PayToCode As String = "" Implements IDocuments.PayToCode
    Public Property Address As String = "" Implements IDocuments.Address
    Public Property Address2 As String = "" Implements IDocuments.Address2
    Public Property ContactPersonCode As Integer Implements IDocuments.ContactPersonCode
    Public Property SalesPersonCode As Integer Implements IDocuments.SalesPersonCode
    Public Property PaymentMethod As String = "" Implements IDocuments.PaymentMethod
    Public Property DiscountPercent As Double Implements IDocuments.DiscountPercent
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IDocuments.UserFields
    Public ReadOnly Property Lines As New Document_Lines Implements IDocuments.Lines
    ''' <summary>
    ''' SpecialLines, TaxExtension and AddressExtension have no table, so they travel only through
    ''' XML and are never saved by Add or Update nor read by GetByKey, whereas the DI API stores
    ''' them with the document.
    ''' </summary>
    Public ReadOnly Property SpecialLines As New Document_SpecialLines Implements IDocuments.SpecialLines
    Public ReadOnly Property TaxExtension As New TaxExtension Implements IDocuments.TaxExtension
    Public ReadOnly Property AddressExtension As New AddressExtension Implements IDocuments.AddressExtension

    ''' <summary>A document added without a number (DocNum 0) gets the next one of its table.</summary>
    Public Overrides Function Add() As Integer
        ' DocNum becomes the table's largest plus one, e.g. 101 after 100, whatever Series says,
        ' and a DocNum set by the caller is kept even when HandWritten is not tYES, whereas the DI
        ' API numbers by series and takes a manual number only for a handwritten document.
        If DocNum = 0 Then DocNum = CInt(If(Comp.Scalar("SELECT MAX(DocNum) FROM """ & Tbl & """", True), 0)) + 1
        Return MyBase.Add()
    End Function

    ''' <summary>Marks the stored document as canceled (column CANCELED = 'Y').</summary>
    Public Function Cancel() As Integer
        ' Only the CANCELED flag is set and the count of changed rows is not checked, so a
        ' DocEntry with no stored row still gives 0, whereas the DI API fails to cancel a document
        ' that does not exist.
        Return Run(Sub() Comp.Exec("UPDATE """ & Tbl & """ SET CANCELED='Y' WHERE DocEntry=@p0", DocEntry))
    End Function
End Class

Public Interface IDocument_Lines
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property LineNum As Integer
    Property VisualOrder As Integer
    Property ItemCode As String
    Property Quantity As Double
    Property Price As Double
    Property UnitPrice As Double
    Property DiscountPercent As Double
    Property LineTotal As Double
    Property Weight1 As Double
    Property TreeType As BoItemTreeTypes
    Property LineStatus As BoStatus
    Property ShipToCode As String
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
    Public Property VisualOrder As Integer Implements IDocument_Lines.VisualOrder
    Public Property ItemCode As String = "" Implements IDocument_Lines.ItemCode
    Public Property Quantity As Double Implements IDocument_Lines.Quantity
    Public Property Price As Double Implements IDocument_Lines.Price
    Public Property UnitPrice As Double Implements IDocument_Lines.UnitPrice
    Public Property DiscountPercent As Double Implements IDocument_Lines.DiscountPercent
    Public Property LineTotal As Double Implements IDocument_Lines.LineTotal
    Public Property Weight1 As Double Implements IDocument_Lines.Weight1
    Public Property TreeType As BoItemTreeTypes Implements IDocument_Lines.TreeType
    Public Property LineStatus As BoStatus Implements IDocument_Lines.LineStatus
    Public Property ShipToCode As String = "" Implements IDocument_Lines.ShipToCode
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IDocument_Lines.UserFields
End Class

Public Interface IDocument_SpecialLines
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property AfterLineNumber As Integer
End Interface

Public Class Document_SpecialLines
    Inherits Lines
    Implements IDocument_SpecialLines

    Private ReadOnly Property ICount As Integer Implements IDocument_SpecialLines.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IDocument_SpecialLines.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IDocument_SpecialLines.Add
        Add()
    End Sub

    Public Property AfterLineNumber As Integer Implements IDocument_SpecialLines.AfterLineNumber
End Class

Public Interface IDocumentsAdditionalExpenses
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property ExpenseCode As Integer
    Property LineTotal As Double
End Interface

Public Class DocumentsAdditionalExpenses
    Inherits Lines
    Implements IDocumentsAdditionalExpenses

    Private ReadOnly Property ICount As Integer Implements IDocumentsAdditionalExpenses.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IDocumentsAdditionalExpenses.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IDocumentsAdditionalExpenses.Add
        Add()
    End Sub

    Public Property ExpenseCode As Integer Implements IDocumentsAdditionalExpenses.ExpenseCode
    Public Property LineTotal As Double Implements IDocumentsAdditionalExpenses.LineTotal
End Class

Public Interface IDocument_LinesAdditionalExpenses
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property ExpenseCode As Integer
    Property LineTotal As Double
End Interface

Public Class Document_LinesAdditionalExpenses
    Inherits Lines
    Implements IDocument_LinesAdditionalExpenses

    Private ReadOnly Property ICount As Integer Implements IDocument_LinesAdditionalExpenses.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IDocument_LinesAdditionalExpenses.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IDocument_LinesAdditionalExpenses.Add
        Add()
    End Sub

    Public Property ExpenseCode As Integer Implements IDocument_LinesAdditionalExpenses.ExpenseCode
    Public Property LineTotal As Double Implements IDocument_LinesAdditionalExpenses.LineTotal
End Class

Public Interface IBatchNumbers
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property BatchNumber As String
    Property Quantity As Double
    Property BaseLineNumber As Integer
End Interface

Public Class BatchNumbers
    Inherits Lines
    Implements IBatchNumbers

    Private ReadOnly Property ICount As Integer Implements IBatchNumbers.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IBatchNumbers.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IBatchNumbers.Add
        Add()
    End Sub

    Public Property BatchNumber As String = "" Implements IBatchNumbers.BatchNumber
    Public Property Quantity As Double Implements IBatchNumbers.Quantity
    Public Property BaseLineNumber As Integer Implements IBatchNumbers.BaseLineNumber
End Class

Public Interface ITaxExtension
    Property StreetS As String
    Property StreetNoS As String
    Property BlockS As String
    Property BuildingS As String
    Property CityS As String
    Property ZipCodeS As String
    Property StateS As String
    Property CountryS As String
    Property StreetB As String
    Property StreetNoB As String
    Property BlockB As String
    Property BuildingB As String
    Property CityB As String
    Property ZipCodeB As String
    Property StateB As String
    Property CountryB As String
End Interface

Public Class TaxExtension
    Inherits BO
    Implements ITaxExtension

    Public Property StreetS As String = "" Implements ITaxExtension.StreetS
    Public Property StreetNoS As String = "" Implements ITaxExtension.StreetNoS
    Public Property BlockS As String = "" Implements ITaxExtension.BlockS
    Public Property BuildingS As String = "" Implements ITaxExtension.BuildingS
    Public Property CityS As String = "" Implements ITaxExtension.CityS
    Public Property ZipCodeS As String = "" Implements ITaxExtension.ZipCodeS
    Public Property StateS As String = "" Implements ITaxExtension.StateS
    Public Property CountryS As String = "" Implements ITaxExtension.CountryS
    Public Property StreetB As String = "" Implements ITaxExtension.StreetB
    Public Property StreetNoB As String = "" Implements ITaxExtension.StreetNoB
    Public Property BlockB As String = "" Implements ITaxExtension.BlockB
    Public Property BuildingB As String = "" Implements ITaxExtension.BuildingB
    Public Property CityB As String = "" Implements ITaxExtension.CityB
    Public Property ZipCodeB As String = "" Implements ITaxExtension.ZipCodeB
    Public Property StateB As String = "" Implements ITaxExtension.StateB
    Public Property CountryB As String = "" Implements ITaxExtension.CountryB
End Class

Public Interface IAddressExtension
    Property ShipToStreet As String
    Property ShipToStreetNo As String
    Property ShipToBlock As String
    Property ShipToBuilding As String
    Property ShipToCity As String
    Property ShipToZipCode As String
    Property ShipToCounty As String
    Property ShipToState As String
    Property ShipToCountry As String
    Property ShipToAddress2 As String
    Property ShipToAddress3 As String
    Property ShipToGlobalLocationNumber As String
    Property BillToStreet As String
    Property BillToStreetNo As String
    Property BillToBlock As String
    Property BillToBuilding As String
    Property BillToCity As String
    Property BillToZipCode As String
    Property BillToCounty As String
    Property BillToState As String
    Property BillToCountry As String
    Property BillToAddress2 As String
    Property BillToAddress3 As String
    Property BillToGlobalLocationNumber As String
End Interface

Public Class AddressExtension
    Inherits BO
    Implements IAddressExtension

    Public Property ShipToStreet As String = "" Implements IAddressExtension.ShipToStreet
    Public Property ShipToStreetNo As String = "" Implements IAddressExtension.ShipToStreetNo
    Public Property ShipToBlock As String = "" Implements IAddressExtension.ShipToBlock
    Public Property ShipToBuilding As String = "" Implements IAddressExtension.ShipToBuilding
    Public Property ShipToCity As String = "" Implements IAddressExtension.ShipToCity
    Public Property ShipToZipCode As String = "" Implements IAddressExtension.ShipToZipCode
    Public Property ShipToCounty As String = "" Implements IAddressExtension.ShipToCounty
    Public Property ShipToState As String = "" Implements IAddressExtension.ShipToState
    Public Property ShipToCountry As String = "" Implements IAddressExtension.ShipToCountry
    Public Property ShipToAddress2 As String = "" Implements IAddressExtension.ShipToAddress2
    Public Property ShipToAddress3 As String = "" Implements IAddressExtension.ShipToAddress3
    Public Property ShipToGlobalLocationNumber As String = "" Implements IAddressExtension.ShipToGlobalLocationNumber
    Public Property BillToStreet As String = "" Implements IAddressExtension.BillToStreet
    Public Property BillToStreetNo As String = "" Implements IAddressExtension.BillToStreetNo
    Public Property BillToBlock As String = "" Implements IAddressExtension.BillToBlock
    Public Property BillToBuilding As String = "" Implements IAddressExtension.BillToBuilding
    Public Property BillToCity As String = "" Implements IAddressExtension.BillToCity
    Public Property BillToZipCode As String = "" Implements IAddressExtension.BillToZipCode
    Public Property BillToCounty As String = "" Implements IAddressExtension.BillToCounty
    Public Property BillToState As String = "" Implements IAddressExtension.BillToState
    Public Property BillToCountry As String = "" Implements IAddressExtension.BillToCountry
    Public Property BillToAddress2 As String = "" Implements IAddressExtension.BillToAddress2
    Public Property BillToAddress3 As String = "" Implements IAddressExtension.BillToAddress3
    Public Property BillToGlobalLocationNumber As String = "" Implements IAddressExtension.BillToGlobalLocationNumber
End Class

Public Interface IBusinessPartners
    Property CardCode As String
    Property CardName As String
    Property CardType As BoCardTypes
    Property Series As Integer
    Property ContactPerson As String
    Property ShipToDefault As String
    Property BilltoDefault As String
    Property PeymentMethodCode As String
    Property PaymentBlock As BoYesNoEnum
    Property PaymentBlockDescription As Integer
    Property DefaultBankCode As String
    Property DefaultBranch As String
    Property BankCountry As String
    Property DefaultAccount As String
    ReadOnly Property UserFields As UserFields
    ReadOnly Property ContactEmployees As ContactEmployees
    ReadOnly Property Addresses As BPAddresses
    ReadOnly Property BPBankAccounts As BPBankAccounts
    ReadOnly Property DiscountGroups As BPDiscountGroups
    ReadOnly Property BPPaymentMethods As BPPaymentMethods
End Interface

''' <summary>A business partner in OCRD, its contacts in OCPR and addresses in CRD1.</summary>
Public Class BusinessPartners
    Inherits BO
    Implements IBusinessPartners

    Public Sub New()
        Tbl = "OCRD"
        Keys = {"CardCode"}
        ContactEmployees.Tbl = "OCPR"
        ContactEmployees.Link = "CardCode"
        Addresses.Tbl = "CRD1"
        Addresses.Link = "CardCode"
    End Sub

    Public Property CardCode As String = "" Implements IBusinessPartners.CardCode
    Public Property CardName As String = "" Implements IBusinessPartners.CardName
    Public Property CardType As BoCardTypes Implements IBusinessPartners.CardType
    ''' <summary>
    ''' Series is only stored: Add never makes a CardCode from it and inserts the partner with
    ''' CardCode as given, even empty, whereas the DI API fills CardCode from the next number of a
    ''' numbering series.
    ''' </summary>
    Public Property Series As Integer Implements IBusinessPartners.Series
    Public Property ContactPerson As String = "" Implements IBusinessPartners.ContactPerson
    Public Property ShipToDefault As String = "" Implements IBusinessPartners.ShipToDefault
    Public Property BilltoDefault As String = "" Implements IBusinessPartners.BilltoDefault
    Public Property PeymentMethodCode As String = "" Implements IBusinessPartners.PeymentMethodCode
    Public Property PaymentBlock As BoYesNoEnum Implements IBusinessPartners.PaymentBlock
    Public Property PaymentBlockDescription As Integer Implements IBusinessPartners.PaymentBlockDescription
    Public Property DefaultBankCode As String = "" Implements IBusinessPartners.DefaultBankCode
    Public Property DefaultBranch As String = "" Implements IBusinessPartners.DefaultBranch
    Public Property BankCountry As String = "" Implements IBusinessPartners.BankCountry
    Public Property DefaultAccount As String = "" Implements IBusinessPartners.DefaultAccount
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IBusinessPartners.UserFields
    Public ReadOnly Property ContactEmployees As New ContactEmployees Implements IBusinessPartners.ContactEmployees
    Public ReadOnly Property Addresses As New BPAddresses Implements IBusinessPartners.Addresses
    ''' <summary>
    ''' BPBankAccounts, DiscountGroups and BPPaymentMethods have no table, so their lines are
    ''' carried only in XML and never saved or loaded, whereas the DI API stores them with the
    ''' partner.
    ''' </summary>
    Public ReadOnly Property BPBankAccounts As New BPBankAccounts Implements IBusinessPartners.BPBankAccounts
    Public ReadOnly Property DiscountGroups As New BPDiscountGroups Implements IBusinessPartners.DiscountGroups
    Public ReadOnly Property BPPaymentMethods As New BPPaymentMethods Implements IBusinessPartners.BPPaymentMethods
End Class

Public Interface IContactEmployees
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property Name As String
End Interface

Public Class ContactEmployees
    Inherits Lines
    Implements IContactEmployees

    Private ReadOnly Property ICount As Integer Implements IContactEmployees.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IContactEmployees.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IContactEmployees.Add
        Add()
    End Sub

    Public Property Name As String = "" Implements IContactEmployees.Name
End Class

Public Interface IBPAddresses
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property AddressName As String
    Property Street As String
    Property Block As String
    Property ZipCode As String
    Property City As String
End Interface

Public Class BPAddresses
    Inherits Lines
    Implements IBPAddresses

    Private ReadOnly Property ICount As Integer Implements IBPAddresses.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IBPAddresses.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IBPAddresses.Add
        Add()
    End Sub

    Public Property AddressName As String = "" Implements IBPAddresses.AddressName
    Public Property Street As String = "" Implements IBPAddresses.Street
    Public Property Block As String = "" Implements IBPAddresses.Block
    Public Property ZipCode As String = "" Implements IBPAddresses.ZipCode
    Public Property City As String = "" Implements IBPAddresses.City
End Class

Public Interface IBPBankAccounts
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property BankCode As String
    Property BPCode As String
    Property Branch As String
    Property Country As String
    Property AccountNo As String
End Interface

Public Class BPBankAccounts
    Inherits Lines
    Implements IBPBankAccounts

    Private ReadOnly Property ICount As Integer Implements IBPBankAccounts.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IBPBankAccounts.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IBPBankAccounts.Add
        Add()
    End Sub

    Public Property BankCode As String = "" Implements IBPBankAccounts.BankCode
    Public Property BPCode As String = "" Implements IBPBankAccounts.BPCode
    Public Property Branch As String = "" Implements IBPBankAccounts.Branch
    Public Property Country As String = "" Implements IBPBankAccounts.Country
    Public Property AccountNo As String = "" Implements IBPBankAccounts.AccountNo
End Class

Public Interface IBPDiscountGroups
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property BaseObjectType As DiscountGroupBaseObjectEnum
    Property ObjectEntry As String
End Interface

Public Class BPDiscountGroups
    Inherits Lines
    Implements IBPDiscountGroups

    Private ReadOnly Property ICount As Integer Implements IBPDiscountGroups.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IBPDiscountGroups.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IBPDiscountGroups.Add
        Add()
    End Sub

    Public Property BaseObjectType As DiscountGroupBaseObjectEnum Implements IBPDiscountGroups.BaseObjectType
    Public Property ObjectEntry As String = "" Implements IBPDiscountGroups.ObjectEntry
End Class

Public Interface IBPPaymentMethods
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property PaymentMethodCode As String
End Interface

Public Class BPPaymentMethods
    Inherits Lines
    Implements IBPPaymentMethods

    Private ReadOnly Property ICount As Integer Implements IBPPaymentMethods.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IBPPaymentMethods.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IBPPaymentMethods.Add
        Add()
    End Sub

    Public Property PaymentMethodCode As String = "" Implements IBPPaymentMethods.PaymentMethodCode
End Class

Public Interface IServiceContracts
    Property ContractID As Integer
    Property CustomerCode As String
    Property Description As String
    Property ContractType As BoContractTypes
    Property ServiceType As BoServiceTypes
    Property Status As BoSvcContractStatus
    Property StartDate As Date
    Property EndDate As Date
    Property TerminationDate As Date
    Property Renewal As BoYesNoEnum
    Property RemindUnit As Integer
    Property ReminderTime As Integer
    Property ResolutionUnit As Integer
    Property ResolutionTime As Integer
    Property ResponseUnit As Integer
    Property ResponseTime As Integer
    Property IncludeHolidays As BoYesNoEnum
    Property IncludeLabor As BoYesNoEnum
    Property IncludeParts As BoYesNoEnum
    Property IncludeTravel As BoYesNoEnum
    Property MondayEnabled As BoYesNoEnum
    Property MondayStart As Date
    Property MondayEnd As Date
    Property TuesdayEnabled As BoYesNoEnum
    Property TuesdayStart As Date
    Property TuesdayEnd As Date
    Property WednesdayEnabled As BoYesNoEnum
    Property WednesdayStart As Date
    Property WednesdayEnd As Date
    Property ThursdayEnabled As BoYesNoEnum
    Property ThursdayStart As Date
    Property ThursdayEnd As Date
    Property FridayEnabled As BoYesNoEnum
    Property FridayStart As Date
    Property FridayEnd As Date
    Property SaturdayEnabled As BoYesNoEnum
    Property SaturdayStart As Date
    Property SaturdayEnd As Date
    Property SundayEnabled As BoYesNoEnum
    Property SundayStart As Date
    Property SundayEnd As Date
    ReadOnly Property UserFields As UserFields
    ReadOnly Property Lines As ServiceContract_Lines
End Interface

''' <summary>A service contract in OCTR, its lines in CTR1.</summary>
Public Class ServiceContracts
    Inherits BO
    Implements IServiceContracts

    Public Sub New()
        Tbl = "OCTR"
        Keys = {"ContractID"}
        AutoKey = True
        Lines.Tbl = "CTR1"
        Lines.Link = "ContractID"
        Lines.LineCol = "Line"
    End Sub

    Public Property ContractID As Integer Implements IServiceContracts.ContractID
    Public Property CustomerCode As String = "" Implements IServiceContracts.CustomerCode
    Public Property Description As String = "" Implements IServiceContracts.Description
    Public Property ContractType As BoContractTypes Implements IServiceContracts.ContractType
    Public Property ServiceType As BoServiceTypes Implements IServiceContracts.ServiceType
    Public Property Status As BoSvcContractStatus Implements IServiceContracts.Status
    Public Property StartDate As Date Implements IServiceContracts.StartDate
    Public Property EndDate As Date Implements IServiceContracts.EndDate
    Public Property TerminationDate As Date Implements IServiceContracts.TerminationDate
    Public Property Renewal As BoYesNoEnum Implements IServiceContracts.Renewal
    Public Property RemindUnit As Integer Implements IServiceContracts.RemindUnit
    Public Property ReminderTime As Integer Implements IServiceContracts.ReminderTime
    Public Property ResolutionUnit As Integer Implements IServiceContracts.ResolutionUnit
    Public Property ResolutionTime As Integer Implements IServiceContracts.ResolutionTime
    Public Property ResponseUnit As Integer Implements IServiceContracts.ResponseUnit
    Public Property ResponseTime As Integer Implements IServiceContracts.ResponseTime
    Public Property IncludeHolidays As BoYesNoEnum Implements IServiceContracts.IncludeHolidays
    Public Property IncludeLabor As BoYesNoEnum Implements IServiceContracts.IncludeLabor
    Public Property IncludeParts As BoYesNoEnum Implements IServiceContracts.IncludeParts
    Public Property IncludeTravel As BoYesNoEnum Implements IServiceContracts.IncludeTravel
    Public Property MondayEnabled As BoYesNoEnum Implements IServiceContracts.MondayEnabled
    Public Property MondayStart As Date Implements IServiceContracts.MondayStart
    Public Property MondayEnd As Date Implements IServiceContracts.MondayEnd
    Public Property TuesdayEnabled As BoYesNoEnum Implements IServiceContracts.TuesdayEnabled
    Public Property TuesdayStart As Date Implements IServiceContracts.TuesdayStart
    Public Property TuesdayEnd As Date Implements IServiceContracts.TuesdayEnd
    Public Property WednesdayEnabled As BoYesNoEnum Implements IServiceContracts.WednesdayEnabled
    Public Property WednesdayStart As Date Implements IServiceContracts.WednesdayStart
    Public Property WednesdayEnd As Date Implements IServiceContracts.WednesdayEnd
    Public Property ThursdayEnabled As BoYesNoEnum Implements IServiceContracts.ThursdayEnabled
    Public Property ThursdayStart As Date Implements IServiceContracts.ThursdayStart
    Public Property ThursdayEnd As Date Implements IServiceContracts.ThursdayEnd
    Public Property FridayEnabled As BoYesNoEnum Implements IServiceContracts.FridayEnabled
    Public Property FridayStart As Date Implements IServiceContracts.FridayStart
    Public Property FridayEnd As Date Implements IServiceContracts.FridayEnd
    Public Property SaturdayEnabled As BoYesNoEnum Implements IServiceContracts.SaturdayEnabled
    Public Property SaturdayStart As Date Implements IServiceContracts.SaturdayStart
    Public Property SaturdayEnd As Date Implements IServiceContracts.SaturdayEnd
    Public Property SundayEnabled As BoYesNoEnum Implements IServiceContracts.SundayEnabled
    Public Property SundayStart As Date Implements IServiceContracts.SundayStart
    Public Property SundayEnd As Date Implements IServiceContracts.SundayEnd
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IServiceContracts.UserFields
    Public ReadOnly Property Lines As New ServiceContract_Lines Implements IServiceContracts.Lines
End Class

Public Interface IServiceContract_Lines
    ReadOnly Property Count As Integer
    Sub SetCurrentLine(LineNum As Integer)
    Sub Add()
    Property ItemCode As String
    Property ItemGroup As Integer
    Property InternalSerialNum As String
    Property ManufacturerSerialNum As String
    Property StartDate As Date
    Property EndDate As Date
    Property TerminationDate As Date
    ReadOnly Property UserFields As UserFields
End Interface

Public Class ServiceContract_Lines
    Inherits Lines
    Implements IServiceContract_Lines

    ''' <summary>The serial numbers are kept in CTR1's InternalSN and ManufSN, which the code updates by SQL.</summary>
    Public Sub New()
        Cols("InternalSerialNum=InternalSN,ManufacturerSerialNum=ManufSN")
    End Sub

    Private ReadOnly Property ICount As Integer Implements IServiceContract_Lines.Count
        Get
            Return Count
        End Get
    End Property

    Private Sub ISetCurrentLine(LineNum As Integer) Implements IServiceContract_Lines.SetCurrentLine
        SetCurrentLine(LineNum)
    End Sub

    Private Sub IAdd() Implements IServiceContract_Lines.Add
        Add()
    End Sub

    Public Property ItemCode As String = "" Implements IServiceContract_Lines.ItemCode
    Public Property ItemGroup As Integer Implements IServiceContract_Lines.ItemGroup
    Public Property InternalSerialNum As String = "" Implements IServiceContract_Lines.InternalSerialNum
    Public Property ManufacturerSerialNum As String = "" Implements IServiceContract_Lines.ManufacturerSerialNum
    Public Property StartDate As Date Implements IServiceContract_Lines.StartDate
    Public Property EndDate As Date Implements IServiceContract_Lines.EndDate
    Public Property TerminationDate As Date Implements IServiceContract_Lines.TerminationDate
    Public ReadOnly Property UserFields As New UserFields(Me) Implements IServiceContract_Lines.UserFields
End Class

Public Interface ICustomerEquipmentCards
    Property EquipmentCardNum As Integer
    Property CustomerCode As String
    Property ItemCode As String
    Property InternalSerialNum As String
    Property ManufacturerSerialNum As String
    ReadOnly Property UserFields As UserFields
End Interface

''' <summary>An equipment card in OINS.</summary>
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
    Public Property CustomerCode As String = "" Implements ICustomerEquipmentCards.CustomerCode
    Public Property ItemCode As String = "" Implements ICustomerEquipmentCards.ItemCode
    Public Property InternalSerialNum As String = "" Implements ICustomerEquipmentCards.InternalSerialNum
    Public Property ManufacturerSerialNum As String = "" Implements ICustomerEquipmentCards.ManufacturerSerialNum
    Public ReadOnly Property UserFields As New UserFields(Me) Implements ICustomerEquipmentCards.UserFields
End Class
