' The map of DI objects and properties to tables and fields.
Public Class DIMapTests
    <Fact> Sub DIMAP_LoadsTheEncryptedMapSavedInTheApplicationFolder()
        Dim m As New SBOTools.DI.DIPropertyDBFieldNameMapping
        m.htDIObject_TableName.Add("BusinessPartners", "OCRD")
        m.htDIObjectProperty_FieldName.Add("BusinessPartners.FederalTaxID", "LicTradNum")
        ' Saved as DIMAP.o1dimap in the application folder, where the static lookups look for the
        ' map.
        Dim f = ObsaTix.Objets.AppPath(True) & "DIMAP.o1dimap"
        m.SaveFile(f)
        Try
            ' Clearing the cached map makes the next lookup load it again from that file.
            SBOTools.DI.DIMAP = Nothing
            Assert.Equal("OCRD", SBOTools.DI.GetTableName("BusinessPartners"))
            Assert.Equal("OCRD", SBOTools.DI.GetTableNameFromObjectID(SAPbobsCOM.BoObjectTypes.oBusinessPartners))
            Assert.Equal("BusinessPartners", SBOTools.DI.GetDIObjectName("OCRD"))
            Assert.Equal("LicTradNum", SBOTools.DI.GetDBFieldName("BusinessPartners", "FederalTaxID"))
            Assert.Equal("FederalTaxID", SBOTools.DI.GetDIPropertyName("OCRD", "LicTradNum"))
            ' A property that is not in the map gives Nothing, not an error.
            Assert.Null(SBOTools.DI.GetDBFieldName("BusinessPartners", "CardCode"))
        Finally
            IO.File.Delete(f)
            ' Cleared again so that later tests do not keep this map after its file is deleted.
            SBOTools.DI.DIMAP = Nothing
        End Try
    End Sub

    <Fact> Sub LoadFile_AddsPlainXmlAndKeepsTheFirstEntry()
        Dim f = IO.Path.GetTempFileName
        IO.File.WriteAllText(f, "<Objects><Items Table=""OITM""><Property Name=""ItemName""><Alias>ItemName</Alias></Property></Items><Orders Table=""OITM""/></Objects>")
        ' The constructor already reads the file, and LoadFile reads it a second time; the entries
        ' already present do not make it fail.
        Dim m As New SBOTools.DI.DIPropertyDBFieldNameMapping(f)
        m.LoadFile(f)
        ' Items and Orders both name table OITM; the reverse lookup gives Items, the first one
        ' read.
        Assert.Equal("Items", m.GetDIObjectName("OITM"))
        Assert.Equal("OITM", m.GetTableName("Orders"))
        Assert.Equal("ItemName", m.GetDIPropertyName("OITM", "ItemName"))
        IO.File.WriteAllText(f, "<Objects><Items/></Objects>")
        ' An object element without a Table attribute makes LoadFile throw.
        Assert.ThrowsAny(Of Exception)(Sub() m.LoadFile(f))
    End Sub
End Class
