''' <summary>
''' Tests CC_Client against the database: the lookup tables for form controls, the generated
''' client-number sequence, saving, reading, updating and deleting clients, and filtered, paged
''' search. Each test creates its own rows through shared helpers. The search tests use
''' SaveTwoClients, whose fresh token in both surnames narrows every search to the clients it saved.
''' They also use Found, which first checks that one page of ten held the whole result, so the IDs
''' compared are the full, ordered result.
''' </summary>
Public Class ClientTests

    <Fact>
    Public Sub GetDataForControls_GivesTheSevenTablesWithTherapistsAsOT()
        Dim objTherapist As EC_Professional = SaveNewProfessional("OT")
        Dim objArchitect As EC_Professional = SaveNewProfessional("AR")

        Dim objData As DataSet = New CC_Client().GetDataForControls()

        ' Six lookup tables are checked only for rows; the seventh, OT, is checked by content
        ' below, and must list the saved therapist but not the architect.
        For Each strTable As String In New String() {"ETHNICITY", "RELIGION", "PROPERTYTYPE", "TENURE", "TITLE", "MARITALSTATUS"}
            Assert.NotEmpty(objData.Tables(strTable).Rows)
        Next
        Assert.Contains(objTherapist.Surname, Column(objData.Tables("OT"), "SURNAME"))
        Assert.DoesNotContain(objArchitect.Surname, Column(objData.Tables("OT"), "SURNAME"))
    End Sub

    <Fact>
    Public Sub GetGeneratedClientID_IssuesANewNumberEachCall()
        Dim objClients As New CC_Client

        Dim strFirst As String = objClients.GetGeneratedClientID()
        Dim strSecond As String = objClients.GetGeneratedClientID()

        ' A generated number must be exactly nine digits, and a later call must give a larger one,
        ' compared as numbers.
        Assert.Matches("^[0-9]{9}$", strFirst)
        Assert.True(Long.Parse(strSecond) > Long.Parse(strFirst))
    End Sub

    <Fact>
    Public Sub DeleteGeneratedClientID_ReleasesTheNumberOnceThenReturnsFalse()
        Dim objClients As New CC_Client
        Dim strNumber As String = objClients.GetGeneratedClientID()

        Assert.True(objClients.DeleteGeneratedClientID(strNumber))
        Assert.False(objClients.DeleteGeneratedClientID(strNumber))
    End Sub

    <Fact>
    Public Sub SaveClient_EveryFieldIsReadBackAsSent()
        Dim objClient As EC_Client = NewClient(New CC_Client().GetGeneratedClientID())
        ' The client is linked to a real saved OT professional, whose numeric ID is turned to text
        ' for EC_Client.
        objClient.ProfessionalID = SaveNewProfessional("OT").ProfessionalID.ToString()

        Assert.True(New CC_Client().SaveClient(objClient))

        Dim objRead As EC_Client = New CC_Client().GetClientByID(objClient.ApplIDN)
        AssertSameFields(objClient, objRead)
    End Sub

    <Fact>
    Public Sub SaveClient_ExistingApplIDN_ReturnsFalseWithTheDatabaseMessage()
        Dim objClient As EC_Client = SaveNewClient()
        Dim strErrorMsg As String = ""

        ' A second client with the same ApplIDN must be refused: SaveClient returns False and
        ' fills strErrorMsg by reference with the duplicate-entry text naming that ApplIDN.
        Assert.False(New CC_Client().SaveClient(NewClient(objClient.ApplIDN), strErrorMsg))
        Assert.Contains("Duplicate entry '" & objClient.ApplIDN & "'", strErrorMsg)
    End Sub

    <Fact>
    Public Sub UpdateClient_ChangesTheFieldsAndCanGiveANewApplIDN()
        Dim objClient As EC_Client = SaveNewClient()
        Dim strOldApplIDN As String = objClient.ApplIDN
        ' The ApplIDN itself changes, so UpdateClient is given the old one to find the row; the
        ' two blanks check that empty savings and comments round-trip.
        With objClient
            .ApplIDN = New CC_Client().GetGeneratedClientID()
            .Address = "9 New Road"
            .ApplDOB = "12/11/1945"
            .SavingAmount = ""
            .Comments = ""
        End With

        Assert.True(New CC_Client().UpdateClient(strOldApplIDN, objClient))

        AssertSameFields(objClient, New CC_Client().GetClientByID(objClient.ApplIDN))
        ' GetClientByID gives an object with an empty ApplIDN, not Nothing, when no row matches,
        ' so the old number must find nothing.
        Assert.Equal("", New CC_Client().GetClientByID(strOldApplIDN).ApplIDN)
    End Sub

    <Fact>
    Public Sub DeleteClient_IsNeitherReadNorFound()
        Dim objClient As EC_Client = SaveNewClient()

        Assert.True(New CC_Client().DeleteClient(objClient))

        Assert.Equal("", New CC_Client().GetClientByID(objClient.ApplIDN).ApplIDN)
        ' The second table of a GetClients result holds the TOTAL count, which must be 0 when
        ' filtering on the deleted ApplIDN.
        Assert.Equal(0, CInt(New CC_Client().GetClients(1, 10, strApplidn:=objClient.ApplIDN).Tables(1).Rows(0)("TOTAL")))
    End Sub

    ''' <summary>
    ''' Two clients whose surnames share a token no other client has, so every search below is
    ''' narrowed to them by that token.
    ''' </summary>
    Friend Shared Function SaveTwoClients(ByRef strToken As String) As EC_Client()
        ' The token starts both surnames, so a surname filter equal to it matches just these two
        ' clients, and every other filter is combined with it.
        strToken = UniqueText("Grp")
        Dim objFirst As EC_Client = NewClient(New CC_Client().GetGeneratedClientID())
        Dim objSecond As EC_Client = NewClient(New CC_Client().GetGeneratedClientID())
        With objFirst
            .Surname = strToken & "Smith"
            .Name = "Anne"
            .Address = "10 Oak Road"
            .Postcode = "AA1 1AA"
        End With
        ' The first client keeps NewClient's values for everything not set above. The second
        ' differs from it on gender, religion, age, savings and the benefit flags, and the filter
        ' tests rely on each of these differences.
        With objSecond
            .Surname = strToken & "Jones"
            .Name = "Bill"
            .Address = "20 Elm Street"
            .Postcode = "BB2 2BB"
            .Gender = "M"
            .Religion = "MU"
            .ApplDOB = DateTime.Today.AddYears(-40).ToString("dd/MM/yyyy")
            .SavingAmount = "100.00"
            .Pension = "0"
            .OccupPension = "1"
            .PensionCredit = "0"
            .IncomeSupport = "1"
            .OtherIncome = "0"
        End With
        Assert.True(New CC_Client().SaveClient(objFirst))
        Assert.True(New CC_Client().SaveClient(objSecond))
        Return New EC_Client() {objFirst, objSecond}
    End Function

    Friend Shared Function Found(ByVal objClients As DataSet) As List(Of String)
        ' Rows on the page must equal TOTAL, so a result cut short by paging cannot pass as a
        ' filtered one.
        Assert.Equal(objClients.Tables(0).Rows.Count, CInt(objClients.Tables(1).Rows(0)("TOTAL")))
        Return Column(objClients.Tables(0), "APPLIDN")
    End Function

    <Fact>
    Public Sub GetClients_TextFiltersMatchContainsOrExactly()
        Dim strToken As String = ""
        Dim arrClients() As EC_Client = SaveTwoClients(strToken)
        Dim strFirst As String = arrClients(0).ApplIDN
        Dim strSecond As String = arrClients(1).ApplIDN
        Dim objClients As New CC_Client

        ' With the token alone both match; the expected order, Jones before Smith, follows
        ' ascending surname, as do the orders in the benefit test.
        Assert.Equal({strSecond, strFirst}, Found(objClients.GetClients(1, 10, strToken)))
        ' Dropping the token's first three characters leaves text that starts mid-surname, so the
        ' surname filter must match contained text, not only a prefix.
        Assert.Equal({strFirst}, Found(objClients.GetClients(1, 10, strToken.Substring(3) & "Smi")))
        Assert.Equal({strFirst}, Found(objClients.GetClients(1, 10, strToken, strName:="nn")))
        Assert.Equal({strSecond}, Found(objClients.GetClients(1, 10, strToken, strAddress:="Elm")))
        Assert.Equal({strSecond}, Found(objClients.GetClients(1, 10, strToken, strPostcode:="2BB")))
        Assert.Equal({strFirst}, Found(objClients.GetClients(1, 10, strToken, strApplidn:=strFirst)))
        Assert.Equal({strSecond}, Found(objClients.GetClients(1, 10, strToken, strGender:="M")))
        Assert.Equal({strFirst}, Found(objClients.GetClients(1, 10, strToken, strReligion:="CH")))
        Assert.Empty(Found(objClients.GetClients(1, 10, strToken, strGender:="X")))
    End Sub

    <Fact>
    Public Sub GetClients_AgeAndSavingsFiltersCompareBothWays()
        Dim strToken As String = ""
        Dim arrClients() As EC_Client = SaveTwoClients(strToken)
        Dim objClients As New CC_Client

        ' The second client is 40 with 100.00 saved, so with thresholds of 60 years and 1000 the
        ' first must lie on the other side of both: O and M pick it, Y and L pick the second.
        Assert.Equal({arrClients(0).ApplIDN}, Found(objClients.GetClients(1, 10, strToken, strOYThan:="O", strAge:="60")))
        Assert.Equal({arrClients(1).ApplIDN}, Found(objClients.GetClients(1, 10, strToken, strOYThan:="Y", strAge:="60")))
        Assert.Equal({arrClients(0).ApplIDN}, Found(objClients.GetClients(1, 10, strToken, strSavingMLThan:="M", strSavingAmount:="1000")))
        Assert.Equal({arrClients(1).ApplIDN}, Found(objClients.GetClients(1, 10, strToken, strSavingMLThan:="L", strSavingAmount:="1000")))
    End Sub

    <Fact>
    Public Sub GetClients_EachBenefitFlagMatchesItsOwnColumn()
        Dim strToken As String = ""
        Dim arrClients() As EC_Client = SaveTwoClients(strToken)
        Dim objThird As EC_Client = NewClient(New CC_Client().GetGeneratedClientID())
        With objThird
            .Surname = strToken & "Brown"
            .Pension = "0"
            .OccupPension = "1"
            .OtherIncome = "1"
        End With
        Assert.True(New CC_Client().SaveClient(objThird))
        Dim objClients As New CC_Client
        Dim strFirst As String = arrClients(0).ApplIDN
        Dim strSecond As String = arrClients(1).ApplIDN
        Dim strThird As String = objThird.ApplIDN

        ' No two flags find the same clients, so a swapped column or parameter shows.
        Assert.Equal({strFirst}, Found(objClients.GetClients(1, 10, strToken, strWithpen:="1")))
        ' Only the second and third set OccupPension to 1. In the PensionCredit set below, the
        ' first and third never set that flag, so both rely on NewClient's value.
        Assert.Equal({strThird, strSecond}, Found(objClients.GetClients(1, 10, strToken, strWithOccPen:="1")))
        Assert.Equal({strThird, strFirst}, Found(objClients.GetClients(1, 10, strToken, strWithPenCredit:="1")))
        Assert.Equal({strSecond}, Found(objClients.GetClients(1, 10, strToken, strWithIncSup:="1")))
        Assert.Equal({strThird}, Found(objClients.GetClients(1, 10, strToken, strWithOthInc:="1")))
    End Sub

    <Fact>
    Public Sub GetClients_NoFilterPagesThroughEveryClient()
        SaveTwoClients("")

        ' The lambda fixes GetClients to its two paging arguments, leaving every filter at its
        ' default, so it fits the same page-and-total check the other classes pass by AddressOf.
        AssertSecondPageAndTotal(Function(nPage, nRecordsPerPage) New CC_Client().GetClients(nPage, nRecordsPerPage))
    End Sub

End Class
