''' <summary>
''' Tests CC_Professional: the profession codes offered to controls, a save read back field by
''' field, an update of profession and email, deletion, and listing either every professional or one
''' profession. Each test starts from professionals made by SaveNewProfessional with a chosen
''' profession code.
''' </summary>
Public Class ProfessionalTests

    <Fact>
    Public Sub GetDataForControls_GivesTheProfessions()
        Dim objData As DataSet = New CC_Professional().GetDataForControls()

        Assert.Contains("AR", Column(objData.Tables("PROFESSIONS"), "CODE"))
        Assert.Contains("OT", Column(objData.Tables("PROFESSIONS"), "CODE"))
    End Sub

    <Fact>
    Public Sub SaveProfessional_IsReadBackByID()
        Dim objSaved As EC_Professional = SaveNewProfessional("AR")

        Dim objRead As EC_Professional = New CC_Professional().GetProfessionalByID(objSaved.ProfessionalID)

        With objRead
            Assert.Equal(objSaved.ProfessionalID, .ProfessionalID)
            Assert.Equal(objSaved.Surname, .Surname)
            ' The fixed values are those SaveNewProfessional is expected to store; only the ID and
            ' surname vary per call.
            Assert.Equal("Alex", .Name)
            Assert.Equal("AR", .Profession)
            Assert.Equal("01234000111", .Telephone)
            Assert.Equal("3 Church Road", .Address)
            Assert.Equal("EF5 6GH", .Postcode)
            Assert.Equal("alex@practice.test", .Email)
            Assert.Equal("07700900456", .Mobile)
            Assert.Equal("tester", .AddedBy)
        End With
    End Sub

    <Fact>
    Public Sub UpdateProfessional_ChangesTheFields()
        Dim objProfessional As EC_Professional = SaveNewProfessional("AR")
        ' The profession changes from AR to SU, so the code must be updated like any other field.
        objProfessional.Profession = "SU"
        objProfessional.Email = "new@practice.test"

        Assert.True(New CC_Professional().UpdateProfessional(objProfessional))

        Dim objRead As EC_Professional = New CC_Professional().GetProfessionalByID(objProfessional.ProfessionalID)
        Assert.Equal("SU", objRead.Profession)
        Assert.Equal("new@practice.test", objRead.Email)
    End Sub

    <Fact>
    Public Sub DeleteProfessional_IsNeitherReadNorListed()
        Dim objProfessional As EC_Professional = SaveNewProfessional("OT")

        Assert.True(New CC_Professional().DeleteProfessional(objProfessional))

        ' A professional that no longer exists reads back with ProfessionalID 0.
        Assert.Equal(0, New CC_Professional().GetProfessionalByID(objProfessional.ProfessionalID).ProfessionalID)
        Assert.DoesNotContain(objProfessional.Surname, Column(New CC_Professional().GetProfessionals(0, 0).Tables(0), "SURNAME"))
    End Sub

    <Fact>
    Public Sub GetProfessionals_ListsAllOrOneProfession()
        Dim objArchitect As EC_Professional = SaveNewProfessional("AR")
        Dim objTherapist As EC_Professional = SaveNewProfessional("OT")

        ' Page 0 of 0 serves as the full list, while page 1 of 1000 with OT narrows it to
        ' therapists, every row of which must then have PROFESSION OT.
        Dim objAll As DataSet = New CC_Professional().GetProfessionals(0, 0)
        Dim objTherapists As DataSet = New CC_Professional().GetProfessionals(1, 1000, "OT")

        Assert.Contains(objArchitect.Surname, Column(objAll.Tables(0), "SURNAME"))
        Assert.Contains(objTherapist.Surname, Column(objAll.Tables(0), "SURNAME"))
        Assert.Contains(objTherapist.Surname, Column(objTherapists.Tables(0), "SURNAME"))
        Assert.DoesNotContain(objArchitect.Surname, Column(objTherapists.Tables(0), "SURNAME"))
        Assert.All(Column(objTherapists.Tables(0), "PROFESSION"), Sub(strProfession) Assert.Equal("OT", strProfession))
    End Sub

End Class
