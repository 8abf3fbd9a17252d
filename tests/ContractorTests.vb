''' <summary>
''' Tests CC_Contractor: its lookup tables, a save read back field by field, an update that blanks
''' the work value, deletion and paged listing. Every test starts from a contractor made by
''' SaveNewContractor. The fixed values asserted are those that helper is expected to store, while
''' the ID and company name vary per call.
''' </summary>
Public Class ContractorTests

    <Fact>
    Public Sub GetDataForControls_GivesLocationsAndWarranties()
        Dim objData As DataSet = New CC_Contractor().GetDataForControls()

        Assert.Contains("NO", Column(objData.Tables("LOCATIONS"), "CODE"))
        Assert.Contains("W5", Column(objData.Tables("WARRANTY"), "CODE"))
    End Sub

    <Fact>
    Public Sub SaveContractor_IsReadBackByID()
        Dim objSaved As EC_Contractor = SaveNewContractor()

        Dim objRead As EC_Contractor = New CC_Contractor().GetContractorByID(objSaved.ContractorId)

        With objRead
            Assert.Equal(objSaved.ContractorId, .ContractorId)
            Assert.Equal(objSaved.CompanyName, .CompanyName)
            Assert.Equal("2 Mill Lane", .Address)
            Assert.Equal("01234567890", .Telephone)
            Assert.Equal("0123456789", .Fax)
            Assert.Equal("office@builders.test", .Email)
            Assert.Equal("07700900123", .Mobile)
            Assert.Equal("NO", .Location)
            Assert.Equal("1", .VATReg)
            Assert.Equal("W5", .WarrantyID)
            Assert.Equal("GB1234567", .VATNumber)
            Assert.Equal("Pat Builder", .ContactName)
            Assert.Equal("15000.50", .ValueWork)
            Assert.Equal("CD3 4EF", .Postcode)
            Assert.Equal("tester", .AddedBy)
        End With
    End Sub

    <Fact>
    Public Sub UpdateContractor_ChangesTheFieldsAndBlankValueBecomesNull()
        Dim objContractor As EC_Contractor = SaveNewContractor()
        objContractor.ContactName = "New Contact"
        ' A blank ValueWork is expected to be stored as null and read back as an empty string.
        objContractor.ValueWork = ""
        objContractor.ChangedBy = "changer"

        Assert.True(New CC_Contractor().UpdateContractor(objContractor))

        Dim objRead As EC_Contractor = New CC_Contractor().GetContractorByID(objContractor.ContractorId)
        Assert.Equal("New Contact", objRead.ContactName)
        Assert.Equal("", objRead.ValueWork)
        Assert.Equal("changer", objRead.ChangedBy)
    End Sub

    <Fact>
    Public Sub DeleteContractor_IsNeitherReadNorListed()
        Dim objContractor As EC_Contractor = SaveNewContractor()

        Assert.True(New CC_Contractor().DeleteContractor(objContractor))

        ' GetContractorByID gives an object with ContractorId 0 when no row matches.
        Assert.Equal(0, New CC_Contractor().GetContractorByID(objContractor.ContractorId).ContractorId)
        ' Page 0 with 0 per page is used as the whole list, so the deleted name is checked against
        ' every contractor.
        Assert.DoesNotContain(objContractor.CompanyName, Column(New CC_Contractor().GetContractors(0, 0).Tables(0), "COMPANYNAME"))
    End Sub

    <Fact>
    Public Sub GetContractors_GivesOnePageAndTheTotal()
        SaveNewContractor()
        SaveNewContractor()

        AssertSecondPageAndTotal(AddressOf New CC_Contractor().GetContractors)
    End Sub

End Class
