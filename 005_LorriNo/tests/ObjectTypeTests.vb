' Object types read from resObjectTypesNames.txt; server types.
Public Class ObjectTypeTests
    <Fact> Sub ObjectTypes_NamesKeysAndServerTypes()
        TestCompany.Connect("L18")
        TestCompany.Exec("CREATE TABLE OQUT (DocEntry INT, DocNum INT)", "INSERT INTO OQUT VALUES (4, 12)")
        ' Maps each type code to its name as read from the resource file.
        Dim l = SBOTools.GetObjectTypeList()
        Assert.Equal({"oQuotations", "oCustomerEquipmentCards"}, {l("23"), l("176")})
        ' Names are matched regardless of case, and oNothing comes back unchanged.
        Assert.Equal({"23", "oNothing"}, {SBOTools.GetObjectTypeFromStrings("OQUOTATIONS"), SBOTools.GetObjectTypeFromStrings("oNothing")})
        ' Documents with a number are found by it; others keep the key given.
        Assert.Equal({"4", "C1"}, {SBOTools.GetObjectKeyFromStrings("23", "12"), SBOTools.GetObjectKeyFromStrings("2", "C1")})
        ' A code that is not in the list throws.
        Assert.Throws(Of Exception)(Function() SBOTools.GetObjectKeyFromStrings("77777", "1"))
        Assert.Equal(SAPbobsCOM.BoDataServerTypes.dst_MSSQL2012, SBOTools.Str2ServerType("MSSQL2012"))
        Assert.Equal("HANADB", SBOTools.ServerType2Str(SAPbobsCOM.BoDataServerTypes.dst_HANADB))
        ' A server type name outside the enumeration throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() SBOTools.Str2ServerType("Oracle"))
    End Sub
End Class
