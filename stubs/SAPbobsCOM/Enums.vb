' Stand-in for the SAP Business One DI API (SAPbobsCOM): the enumerations the code uses.
' BoObjectTypes values are the object type codes that the code compares with the database.

Public Enum BoObjectTypes
    oBusinessPartners = 2
    oInvoices = 13
    oCreditNotes = 14
    oDeliveryNotes = 15
    oReturns = 16
    oOrders = 17
    oPurchaseInvoices = 18
    oPurchaseCreditNotes = 19
    oPurchaseDeliveryNotes = 20
    oPurchaseReturns = 21
    oPurchaseOrders = 22
    oQuotations = 23
    oInventoryGenEntry = 59
    oInventoryGenExit = 60
    oDrafts = 112
    oUserFields = 152
    oUserTables = 153
    oCustomerEquipmentCards = 176
    oServiceContracts = 190
    oFormattedSearches = 228
    oQueryCategories = 229
    oUserQueries = 230
    oUserKeys = 231
    oUserObjectsMD = 206
    oUserPermissionTree = 300
    BoBridge = 24
    BoRecordset = 300000
    oPurchaseQuotations = 540000006
End Enum

Public Enum BoFieldTypes
    db_Alpha = 0
    db_Memo = 1
    db_Numeric = 2
    db_Date = 3
    db_Float = 4
End Enum

Public Enum BoFldSubTypes
    st_None = 0
    st_Address = 63
    st_Phone = 35
    st_Time = 84
    st_Rate = 82
    st_Sum = 83
    st_Price = 80
    st_Quantity = 81
    st_Percentage = 37
    st_Measurement = 77
    st_Link = 66
    st_Image = 73
End Enum

Public Enum BoYesNoEnum
    tNO = 0
    tYES = 1
End Enum

Public Enum BoUTBTableType
    bott_NoObject = 0
    bott_MasterData = 1
    bott_MasterDataLines = 2
    bott_Document = 3
    bott_DocumentLines = 4
End Enum

Public Enum BoWfTransOpt
    wf_Commit = 0
    wf_RollBack = 1
End Enum

Public Enum BoXmlExportTypes
    ''' <summary>
    ''' Only this member is defined in this stub, unlike the DI API, whose BoXmlExportTypes also has
    ''' xet_AllNodes, xet_ValidNodesOnly and xet_NodesAsProperties (0 to 2).
    ''' </summary>
    xet_ExportImportMode = 3
End Enum

Public Enum BoDataServerTypes
    dst_MSSQL = 1
    dst_DB_2 = 2
    dst_SYBASE = 3
    dst_MSSQL2005 = 4
    dst_MAXDB = 5
    dst_MSSQL2008 = 6
    dst_MSSQL2012 = 7
    dst_MSSQL2014 = 8
    dst_HANADB = 9
    dst_MSSQL2016 = 10
    dst_MSSQL2017 = 11
    dst_MSSQL2019 = 15
End Enum

Public Enum BoItemTreeTypes
    iNotATree = 0
    iSalesTree = 2
    iIngredient = 5
End Enum

Public Enum BoContractTypes
    ct_Customer = 0
    ct_ItemGroup = 1
    ct_SerialNumber = 2
End Enum

Public Enum BoSvcContractStatus
    scs_Approved = 0
    scs_Frozen = 1
    scs_Terminated = 2
    scs_Draft = 3
End Enum

Public Enum BoServiceTypes
    bst_Regular = 0
End Enum

Public Enum BoAddressType
    bo_ShipTo = 0
    bo_BillTo = 1
End Enum

Public Enum BoUPTOptions
    bou_FullReadNone = 1
End Enum

Public Enum BoPermission
    boper_Full = 0
    boper_ReadOnly = 1
    boper_None = 2
End Enum

Public Enum BoMoneyPrecisionTypes
    mpt_Price = 1
End Enum

Public Enum BoFormattedSearchActionEnum
    bofsaNone = 0
    bofsaQuery = 1
End Enum

Public Enum ItemTypeEnum
    itItems = 0
End Enum

Public Enum ServiceTypes
    SeriesService = 1
End Enum

Public Enum SeriesServiceDataInterfaces
    ssdiSeries = 0
    ssdiDocumentTypeParams = 1
End Enum

Public Enum GeneralServiceDataInterfaces
    gsGeneralData = 0
End Enum

Public Enum BoStatus
    bost_Open = 0
    bost_Close = 1
End Enum

Public Enum BoCardTypes
    cCustomer = 0
    cSupplier = 1
    cLid = 2
End Enum

Public Enum DiscountGroupBaseObjectEnum
    dgboItemGroups = 0
    dgboItemProperties = 1
    dgboManufacturer = 2
End Enum


''' <summary>
''' An enum value's stored value (its "valid value") is the first letter of the member name
''' without its lower-case prefix: tYES is "Y", scs_Draft is "D", cCustomer is "C"; when two
''' members share a letter, the number.
''' </summary>
Friend Module EnumValues
    Friend Function Letter(v As Object) As String
        Return Text.RegularExpressions.Regex.Replace(v.ToString, "^[a-z]+_?", "").Substring(0, 1).ToUpper
    End Function

    Friend Function Stored(v As Object) As Object
        Dim l = [Enum].GetValues(v.GetType).Cast(Of Object).Select(AddressOf Letter).ToList
        Return If(l.Distinct.Count = l.Count, CObj(Letter(v)), CInt(v))
    End Function

    Friend Function FromLetter(t As Type, s As String) As Object
        For Each v In [Enum].GetValues(t)
            If Letter(v) = s.ToUpper Then Return v
        Next
        Throw New ArgumentException("'" & s & "' is not a value of " & t.Name)
    End Function
End Module
