''' <summary>
''' Tests CC_GrantOffice, where an office is saved, updated and read together with its list of
''' advisors. The save must be all or nothing: a failing advisor insert has to leave no office
''' behind. Update replaces the advisor list, delete removes the office from lookup and listing, and
''' GetGrantOfficeByAdvisor returns only the offices a user advises.
''' </summary>
Public Class GrantOfficeTests

    <Fact>
    Public Sub SaveGrantOffice_IsReadBackWithItsAdvisorsAndTheirAccessGroups()
        Dim objSaved As EC_GrantOffice = SaveNewGrantOffice(USER_ADMIN, USER_ADVISOR)

        Dim objRead As EC_GrantOffice = New CC_GrantOffice().GetGrantOfficeByID(objSaved.GrantOfficeID)

        Assert.Equal(objSaved.Name, objRead.Name)
        Assert.Equal("1 High Street", objRead.Address)
        Assert.Equal("AB1 2CD", objRead.Postcode)
        Assert.Equal(2, objRead.Advisors.Length)
        ' Advisors come back in the order given to SaveNewGrantOffice, each with its user's access
        ' group and its office's ID.
        Assert.Equal(USER_ADMIN, objRead.Advisors(0).UserID)
        Assert.Equal("AD", objRead.Advisors(0).AccessGroup)
        Assert.Equal(USER_ADVISOR, objRead.Advisors(1).UserID)
        Assert.Equal("AV", objRead.Advisors(1).AccessGroup)
        Assert.Equal(objSaved.GrantOfficeID, objRead.Advisors(1).GrantOfficeID)
    End Sub

    <Fact>
    Public Sub SaveGrantOffice_FailingAdvisorInsert_ReturnsFalseAndLeavesNoOffice()
        Dim objOffice As New EC_GrantOffice
        Dim strErrorMsg As String = ""
        With objOffice
            .GrantOfficeID = "ZZ"
            .Name = "Never saved"
            ' Listing the same advisor twice makes the second advisor insert clash on the
            ' office-and-user key, which the message shows as ZZ- followed by the user ID.
            .Advisors = Advisors(New Integer() {USER_ADVISOR, USER_ADVISOR})
        End With

        Assert.False(New CC_GrantOffice().SaveGrantOffice(objOffice, strErrorMsg))

        Assert.Contains("Duplicate entry 'ZZ-" & USER_ADVISOR & "'", strErrorMsg)
        ' The office row must not survive the failure either; GetGrantOfficeByID then finds
        ' nothing and leaves GrantOfficeID as Nothing.
        Assert.Null(New CC_GrantOffice().GetGrantOfficeByID("ZZ").GrantOfficeID)
    End Sub

    <Fact>
    Public Sub UpdateGrantOffice_ChangesTheOfficeAndReplacesItsAdvisors()
        Dim objOffice As EC_GrantOffice = SaveNewGrantOffice(USER_ADMIN, USER_ADVISOR)
        objOffice.Name = "Renamed office"
        objOffice.Postcode = "ZZ9 9ZZ"
        ' The new single-advisor list must replace the old two rather than add to them.
        objOffice.Advisors = Advisors(New Integer() {USER_OTHER_ADVISOR})

        Assert.True(New CC_GrantOffice().UpdateGrantOffice(objOffice))

        Dim objRead As EC_GrantOffice = New CC_GrantOffice().GetGrantOfficeByID(objOffice.GrantOfficeID)
        Assert.Equal("Renamed office", objRead.Name)
        Assert.Equal("ZZ9 9ZZ", objRead.Postcode)
        Assert.Single(objRead.Advisors)
        Assert.Equal(USER_OTHER_ADVISOR, objRead.Advisors(0).UserID)
    End Sub

    <Fact>
    Public Sub DeleteGrantOffice_IsNeitherReadNorListed()
        Dim objOffice As EC_GrantOffice = SaveNewGrantOffice()

        Assert.True(New CC_GrantOffice().DeleteGrantOffice(objOffice))

        Assert.Null(New CC_GrantOffice().GetGrantOfficeByID(objOffice.GrantOfficeID).GrantOfficeID)
        Assert.DoesNotContain(objOffice.GrantOfficeID, Column(New CC_GrantOffice().GetGrantOffices(0, 0).Tables(0), "GRANTOFFICEID"))
    End Sub

    <Fact>
    Public Sub GetGrantOffices_GivesOnePageAndTheTotal()
        SaveNewGrantOffice()
        SaveNewGrantOffice()

        AssertSecondPageAndTotal(AddressOf New CC_GrantOffice().GetGrantOffices)
    End Sub

    <Fact>
    Public Sub GetGrantOfficeByAdvisor_GivesTheOfficesTheUserAdvises()
        ' Each office has a different sole advisor, so the lookup for USER_OTHER_ADVISOR must
        ' include one office and exclude the other.
        Dim objAdvised As EC_GrantOffice = SaveNewGrantOffice(USER_OTHER_ADVISOR)
        Dim objOther As EC_GrantOffice = SaveNewGrantOffice(USER_ADVISOR)

        Dim objOffices As DataSet = New CC_GrantOffice().GetGrantOfficeByAdvisor(USER_OTHER_ADVISOR)

        Assert.Contains(objAdvised.GrantOfficeID, Column(objOffices.Tables(0), "GRANTOFFICEID"))
        Assert.DoesNotContain(objOther.GrantOfficeID, Column(objOffices.Tables(0), "GRANTOFFICEID"))
    End Sub

End Class
