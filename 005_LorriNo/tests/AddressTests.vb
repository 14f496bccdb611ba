' A partner's address as text, laid out by its country's address format.
Public Class AddressTests
    ''' <summary>
    ''' Tracing the format against the expected text: $T gives 12, $1 the street, $N a line break,
    ''' $B the building, $3 the zip, $2[U] the upper-cased city (lyon → LYON), and $6[D] the country
    ''' name France instead of FR.
    ''' </summary>
    <Fact> Sub GetAddressDescription_LaysTheAddressOutByTheCountryFormat()
        TestCompany.Connect("L21")
        TestCompany.Exec("CREATE TABLE CRD1 (CardCode TEXT, Address TEXT, AdresType TEXT, StreetNo TEXT, Street TEXT, Block TEXT, City TEXT, ZipCode TEXT, County TEXT, State TEXT, Country TEXT, Building TEXT, GlblLocNum TEXT)",
                         "INSERT INTO CRD1 VALUES ('C1', 'HQ', 'S', '12', 'rue Neuve', '', 'lyon', '69001', '', '', 'FR', 'Bat A', '')",
                         "CREATE TABLE OCRY (Code TEXT, Name TEXT, AddrFormat INT)", "INSERT INTO OCRY VALUES ('FR', 'France', 3)",
                         "CREATE TABLE OADF (Code INT, Format TEXT)", "INSERT INTO OADF VALUES (3, '$T $1$N$B$N$3 $2[U]$N$6[D]')",
                         "CREATE TABLE OCST (Code TEXT, Name TEXT)")
        Assert.Equal("12 rue Neuve" & vbCrLf & "Bat A" & vbCrLf & "69001 LYON" & vbCrLf & "France", SBOTools.GetAddressDescription("C1", "HQ", SAPbobsCOM.BoAddressType.bo_ShipTo))
        ' HQ only has a ship-to row ("S"), so the bill-to look-up returns an empty string rather
        ' than failing.
        Assert.Equal("", SBOTools.GetAddressDescription("C1", "HQ", SAPbobsCOM.BoAddressType.bo_BillTo))
    End Sub

    <Fact> Sub AddressFormater_CodesStylesAndLengths()
        TestCompany.Connect("L21B")
        Dim a As New SBOTools.clsAddressFormater With {.Rue = "rue neuve", .Ville = "paris", .Nom = "Martin", .Titre = "Dr"}
        ' $1[P] capitalises the first letter and $2[U] upper-cases the city. $L[3] cuts the next
        ' code to 3 characters, as with $2[O] "paris" → "par" and ${LN} "Martin" → "Mar". Braced
        ' text without $ stays literal, and a lone trailing $ is dropped.
        Assert.Equal("Rue neuve, PARIS - par {TITLE}=Dr Mar ", a.ToString("$1[P], $2[U] - $L[3]$2[O] {TITLE}=${TITLE} $L[3]${LN} $"))
        a.CodePays = "XX"
        TestCompany.Exec("CREATE TABLE OCRY (Code TEXT, Name TEXT, AddrFormat INT)")
        ' Without a pattern, ToString looks up the country's format; XX is missing from the empty
        ' OCRY table, so it throws.
        Dim ex = Assert.Throws(Of Exception)(Function() a.ToString())
        Assert.Equal("Country not found.", ex.Message)
    End Sub
End Class
