''' <summary>
''' Integration tests for CC_Case, with some CC_Client searches, run against a live database. Each
''' test creates its own clients, grant offices, grant types and contractors through shared helpers,
''' saves cases, and reads them back to check fields, estimates, stage, reminders, search filters
''' and counts. Tests that count cases take a count before saving and compare the difference, so
''' rows left by other tests do not matter. Search tests filter on a surname or token belonging to
''' rows they just created, so that only those rows match.
''' </summary>
Public Class CaseTests

    ''' <summary>
    ''' GetCases returns a page of rows in table 0 and the total match count in table 1. The
    ''' equality check holds only when every match fits on the requested page, so callers ask for
    ''' page 1 with room for 10.
    ''' </summary>
    Private Shared Function CaseIDs(ByVal objCases As DataSet) As List(Of String)
        Assert.Equal(objCases.Tables(0).Rows.Count, CInt(objCases.Tables(1).Rows(0)("TOTAL")))
        Return Column(objCases.Tables(0), "CASEID")
    End Function

    Private Shared Function ReminderIDs(ByVal strCaseID As String) As List(Of String)
        Return Column(New CC_Case().GetRemindersByCase(strCaseID).Tables(0), "REMINDERID")
    End Function

    <Fact>
    Public Sub GetDataForControls_GivesTheTenTablesWithRows()
        ' Each save makes sure its lookup table (grant types, architects, contractors, grant
        ' offices) has at least one row even on an empty database.
        SaveNewGrantType("Controls", "10")
        Dim objArchitect As EC_Professional = SaveNewProfessional("AR")
        SaveNewContractor()
        SaveNewGrantOffice()

        Dim objData As DataSet = New CC_Case().GetDataForControls()

        For Each strTable As String In New String() {"STATUS", "REASONS", "HA", "GRANTTYPES", "ARCHITECTS", "CONTRACTORS", "TA", "GO", "STAGES", "QUARTERS"}
            Assert.NotEmpty(objData.Tables(strTable).Rows)
        Next
        Assert.Contains(objArchitect.Surname, Column(objData.Tables("ARCHITECTS"), "SURNAME"))
        ' The comparison is order-sensitive, so the status lookup must come back sorted by code
        ' and hold exactly these three.
        Assert.Equal({"CA", "CL", "OP"}, Column(objData.Tables("STATUS"), "CODE"))
    End Sub

    <Fact>
    Public Sub SaveCase_WithTwoEstimates_IsReadBackWithEverything()
        Dim objFirst As EC_Contractor = SaveNewContractor()
        Dim objSecond As EC_Contractor = SaveNewContractor()
        Dim objCase As EC_Case = NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice().GrantOfficeID)
        With objCase
            .GrantTypeId = SaveNewGrantType("Saved", "40").GrantTypeID
            .ContractorId = objFirst.ContractorId.ToString()
            .ProfessionalId = SaveNewProfessional("AR").ProfessionalID.ToString()
            .CoEstimates = {Estimate(objFirst.ContractorId, "01/01/2025", "05/01/2025", "1"), Estimate(objSecond.ContractorId, "02/01/2025", "", "0")}
        End With

        SaveCase(objCase)

        ' SaveCase generates a six-digit CaseID and writes it, along with the computed stage, back
        ' into the object it was given.
        Assert.Matches("^[0-9]{6}$", objCase.CaseID)
        Assert.Equal("CONT", objCase.Stage)
        Dim objRead As EC_Case = New CC_Case().GetCaseByID(objCase.CaseID)
        AssertSameFields(objCase, objRead)
        Assert.Equal(objCase.AppSL20Rec, objRead.AppSL20Rec)
        Assert.Equal(2, objRead.CoEstimates.Length)
        ' Estimates come back in the order they were saved, with contractor names joined in. An
        ' empty received date stays an empty string rather than becoming NULL.
        Assert.Equal(objFirst.CompanyName, objRead.CoEstimates(0).Name)
        Assert.Equal("05/01/2025", objRead.CoEstimates(0).DateRec)
        Assert.Equal(objSecond.CompanyName, objRead.CoEstimates(1).Name)
        Assert.Equal("", objRead.CoEstimates(1).DateRec)
        ' Reminders 3 and 4 are not written for this case. The list compares in order, so
        ' reminders are also expected in ID order.
        Assert.Equal({"1", "2", "5", "6", "7", "8", "9", "10"}, ReminderIDs(objCase.CaseID))
        Assert.True(New CC_Case().CaseExists(objCase.CaseID))
        ' This check assumes no case has the ID 999999.
        Assert.False(New CC_Case().CaseExists("999999"))
    End Sub

    <Fact>
    Public Sub SaveCase_FailingStep_ReturnsFalseAndLeavesNothingBehind()
        Dim objBadEstimate As EC_Case = NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice().GrantOfficeID)
        ' No contractor has ID Integer.MaxValue, so inserting this estimate breaks the foreign key
        ' after the case row itself has been written.
        objBadEstimate.CoEstimates = {Estimate(Integer.MaxValue, "01/01/2025", "", "1")}
        Dim strErrorMsg As String = ""

        Assert.False(New CC_Case().SaveCase(objBadEstimate, "W", strErrorMsg))
        Assert.Contains("foreign key constraint fails", strErrorMsg)
        ' The ID is assigned before the failing step, yet the case row is absent afterwards. This
        ' shows the whole save is rolled back, not just the failing estimate.
        Assert.Matches("^[0-9]{6}$", objBadEstimate.CaseID)
        Assert.False(New CC_Case().CaseExists(objBadEstimate.CaseID))
        ' For a missing case, GetCaseByID returns an object whose CaseID is Nothing rather than
        ' returning Nothing itself.
        Assert.Null(New CC_Case().GetCaseByID(objBadEstimate.CaseID).CaseID)
    End Sub

    <Fact>
    Public Sub SaveCase_WritesRemindersOnlyForAFlaggedCaseNeitherCancelledNorClosed()
        Dim strApplIDN As String = SaveNewClient().ApplIDN
        Dim strOffice As String = SaveNewGrantOffice().GrantOfficeID
        ' Each pair is a reminder flag and a status: an unflagged open case, a flagged cancelled
        ' case and a flagged closed case. None of them should get reminders.
        Dim arrFlagAndStatus(,) As String = {{"0", "OP"}, {"1", "CA"}, {"1", "CL"}}

        For i As Integer = 0 To arrFlagAndStatus.GetUpperBound(0)
            Dim objCase As EC_Case = NewCase(strApplIDN, strOffice)
            objCase.Reminder = arrFlagAndStatus(i, 0)
            objCase.Status = arrFlagAndStatus(i, 1)

            Assert.Empty(ReminderIDs(SaveCase(objCase).CaseID))
        Next
    End Sub

    <Fact>
    Public Sub UpdateCase_ChangesFieldsReplacesEstimatesAndRecomputesStage()
        Dim objKept As EC_Contractor = SaveNewContractor()
        Dim objCase As EC_Case = NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice().GrantOfficeID)
        objCase.CoEstimates = {Estimate(SaveNewContractor().ContractorId, "01/01/2025", "", "1"), Estimate(SaveNewContractor().ContractorId, "01/01/2025", "", "1")}
        SaveCase(objCase)
        With objCase
            ' An application date 300 days back becomes the latest milestone, which moves the
            ' stage to APPL. Clearing WCGrant checks that an emptied field is saved as empty.
            .AppDate = DaysFromToday(-300)
            .Comments = "Changed"
            .WCGrant = ""
            ' Both old estimates are replaced by this single one rather than being added to.
            .CoEstimates = {Estimate(objKept.ContractorId, "03/03/2025", "04/03/2025", "0")}
        End With

        UpdateCase(objCase)

        Dim objRead As EC_Case = New CC_Case().GetCaseByID(objCase.CaseID)
        AssertSameFields(objCase, objRead)
        Assert.Equal("APPL", objRead.Stage)
        Assert.Single(objRead.CoEstimates)
        Assert.Equal(objKept.CompanyName, objRead.CoEstimates(0).Name)
    End Sub

    <Fact>
    Public Sub UpdateCase_ClosingMarksRemindersDoneButCancellingLeavesThem()
        Dim strOffice As String = SaveNewGrantOffice().GrantOfficeID
        Dim objClosed As EC_Case = SaveCase(NewCase(SaveNewClient().ApplIDN, strOffice))
        Dim objCancelled As EC_Case = SaveCase(NewCase(SaveNewClient().ApplIDN, strOffice))
        Dim objBefore As DataTable = New CC_Case().GetRemindersByCase(objCancelled.CaseID).Tables(0)
        ' At least one reminder starts undone, so the closing check further down is meaningful.
        Assert.Contains("0", Column(objBefore, "DONE"))

        objClosed.Status = "CL"
        UpdateCase(objClosed)
        objCancelled.Status = "CA"
        ' Changing dates that drive reminders on a cancelled case must not recompute them: IDs,
        ' target dates and done flags all stay as they were before.
        objCancelled.CDLandReq = "01/01/2020"
        objCancelled.AppAproval = DaysFromToday(-10)
        UpdateCase(objCancelled)

        Assert.All(Column(New CC_Case().GetRemindersByCase(objClosed.CaseID).Tables(0), "DONE"), Sub(strDone) Assert.Equal("1", strDone))
        Dim objAfter As DataTable = New CC_Case().GetRemindersByCase(objCancelled.CaseID).Tables(0)
        Assert.Equal(Column(objBefore, "REMINDERID"), Column(objAfter, "REMINDERID"))
        Assert.Equal(Column(objBefore, "TARGETDATE"), Column(objAfter, "TARGETDATE"))
        Assert.Equal(Column(objBefore, "DONE"), Column(objAfter, "DONE"))
    End Sub

    <Fact>
    Public Sub UpdateCase_StageIsThatOfTheLatestMilestone()
        Dim objCase As EC_Case = NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice().GrantOfficeID)
        objCase.Reminder = "0"
        ' With the reminder off and both the referral schedule and the contact date cleared, the
        ' stage falls back to REF.
        objCase.OGRefSche = ""
        objCase.OGCContact = ""
        SaveCase(objCase)
        Assert.Equal("REF", New CC_Case().GetCaseByID(objCase.CaseID).Stage)
        Dim arrMilestones(,) As String = {{"OGRefSche", "REF"}, {"OGCContact", "CONT"}, {"AppDate", "APPL"}, {"AppAproval", "APPR"}, _
                                          {"AppSL21", "SL21"}, {"SL21OnSite", "SITE"}, {"WCCOS", "COS"}, {"WCCOMP", "COMP"}}

        For i As Integer = 0 To arrMilestones.GetUpperBound(0)
            ' CallByName sets the named milestone property to a date i - 20 days from today. For
            ' example, i = 0 gives 20 days ago and i = 7 gives 13 days ago, so each milestone is
            ' later than the one before and becomes the stage.
            CallByName(objCase, arrMilestones(i, 0), CallType.Let, DaysFromToday(i - 20))
            UpdateCase(objCase)
            Assert.Equal(arrMilestones(i, 1), New CC_Case().GetCaseByID(objCase.CaseID).Stage)
        Next
        ' Setting the contact date to today makes it the latest date, so the stage drops back to
        ' CONT even though later milestones are filled in. The stage follows the latest date, not
        ' the furthest milestone. UpdateCase also writes it into objCase.
        objCase.OGCContact = DaysFromToday(0)
        UpdateCase(objCase)
        Assert.Equal("CONT", objCase.Stage)
    End Sub

    <Fact>
    Public Sub GetVisitTarget_AddsTheThresholdToContactElseReferral()
        Dim objCases As New CC_Case

        ' Dates are dd/MM/yyyy. Contact 10/01/2026 plus 28 days gives 07/02/2026. With no contact
        ' date, referral 01/01/2026 plus 28 gives 29/01/2026. With neither date, the result is an
        ' empty string.
        Assert.Equal("07/02/2026", objCases.GetVisitTarget("10/01/2026", "01/01/2026"))
        Assert.Equal("29/01/2026", objCases.GetVisitTarget("", "01/01/2026"))
        Assert.Equal("", objCases.GetVisitTarget("", ""))
    End Sub

    <Fact>
    Public Sub GetSL21Target_AddsTheThresholdToRevisedScheduleElseApproval()
        Dim objCases As New CC_Case

        ' The threshold is 60 days. Revised schedule 10/01/2026 plus 60 gives 11/03/2026; without
        ' it, approval 01/01/2026 plus 60 gives 02/03/2026.
        Assert.Equal("11/03/2026", objCases.GetSL21Target("01/01/2026", "10/01/2026"))
        Assert.Equal("02/03/2026", objCases.GetSL21Target("01/01/2026", ""))
        Assert.Equal("", objCases.GetSL21Target("", ""))
    End Sub

    <Fact>
    Public Sub GetApplicationTarget_UsesTheGrantTypesSmallerThresholdElseTheReminders()
        Dim strForty As String = SaveNewGrantType("Forty", "40").GrantTypeID
        Dim strThirty As String = SaveNewGrantType("Thirty", "30").GrantTypeID
        Dim strNone As String = SaveNewGrantType("None", "").GrantTypeID
        Dim objCases As New CC_Case

        ' Grant type Forty adds 40 days: 01/01/2026 gives 10/02/2026.
        Assert.Equal("10/02/2026", objCases.GetApplicationTarget("01/01/2026", "", strForty, ""))
        ' With a second date and two grant types, the count starts from 05/01/2026 and uses the
        ' smaller threshold, 30, giving 04/02/2026.
        Assert.Equal("04/02/2026", objCases.GetApplicationTarget("01/01/2026", "05/01/2026", strForty, strThirty))
        ' A grant type with no threshold falls back to 90 days: 01/01/2026 gives 01/04/2026.
        Assert.Equal("01/04/2026", objCases.GetApplicationTarget("01/01/2026", "", strNone, ""))
        Assert.Equal("", objCases.GetApplicationTarget("", "", strForty, ""))
    End Sub

    <Fact>
    Public Sub GetCompTarget_AddsTheGrantTypeThresholdToApproval()
        Dim strForty As String = SaveNewGrantType("Forty", "40").GrantTypeID
        Dim strThirty As String = SaveNewGrantType("Thirty", "30").GrantTypeID
        Dim objCases As New CC_Case

        ' Forty alone adds 40 days. Thirty with Forty adds the smaller, 30, so 01/01/2026 gives
        ' 31/01/2026. With no grant type, 180 days gives 30/06/2026.
        Assert.Equal("10/02/2026", objCases.GetCompTarget("01/01/2026", strForty, ""))
        Assert.Equal("31/01/2026", objCases.GetCompTarget("01/01/2026", strThirty, strForty))
        Assert.Equal("30/06/2026", objCases.GetCompTarget("01/01/2026", "", ""))
        Assert.Equal("", objCases.GetCompTarget("", strForty, ""))
    End Sub

    <Fact>
    Public Sub GetRemindersByCase_GivesTargetRemindDateDoneAndDue()
        Dim objCase As EC_Case = NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice().GrantOfficeID)
        With objCase
            .OGCContact = ""
            .OGCVisited = ""
            .CDLandReq = DaysFromToday(-10)
            .CDLandRec = DaysFromToday(-5)
            .CDMortReq = DaysFromToday(0)
            .CDMortRec = ""
        End With
        SaveCase(objCase)

        Dim objReminders As DataTable = New CC_Case().GetRemindersByCase(objCase.CaseID).Tables(0)

        Dim objVisit As DataRow = objReminders.Select("REMINDERID = 1")(0)
        Assert.Equal("VISIT", CStr(objVisit("NAME")))
        ' With no contact date the visit target is 28 days after the referral, as in
        ' GetVisitTarget. The expected value puts that referral 365 days before today, and the
        ' remind date falls 7 days before the target.
        Assert.Equal(DateTime.Today.AddDays(-365 + 28), objVisit("TARGETDATE"))
        Assert.Equal(DateTime.Today.AddDays(-365 + 28 - 7), objVisit("REMINDDATE"))
        ' Joining DONE and DUE tests both flags at once: "01" means not done but past its target.
        Assert.Equal("01", CStr(objVisit("DONE")) & CStr(objVisit("DUE")))
        Dim objLand As DataRow = objReminders.Select("REMINDERID = 5")(0)
        ' The land document was requested and then received, so it is done and no longer due.
        Assert.Equal("10", CStr(objLand("DONE")) & CStr(objLand("DUE")))
        Dim objMortgage As DataRow = objReminders.Select("REMINDERID = 6")(0)
        ' The mortgage document was requested today and not yet received: its target is 30 days
        ' out, and it is neither done nor due.
        Assert.Equal(DateTime.Today.AddDays(30), objMortgage("TARGETDATE"))
        Assert.Equal("00", CStr(objMortgage("DONE")) & CStr(objMortgage("DUE")))
    End Sub

    ''' <summary>
    ''' The two clients of ClientTests.SaveTwoClients, each with one case.
    ''' </summary>
    Private Shared Function SaveTwoCases(ByRef strToken As String) As EC_Case()
        ' strToken is passed through ByRef, so callers can filter searches to just these two
        ' clients.
        Dim arrClients() As EC_Client = ClientTests.SaveTwoClients(strToken)
        Dim arrCases(1) As EC_Case
        For i As Integer = 0 To 1
            arrCases(i) = NewCase(arrClients(i).ApplIDN, SaveNewGrantOffice().GrantOfficeID)
            ' Each case gets its own grant office, grant type and contractor, so a filter on any
            ' of them matches exactly one case.
            arrCases(i).GrantTypeId = SaveNewGrantType("Search", "10").GrantTypeID
            arrCases(i).ContractorId = SaveNewContractor().ContractorId.ToString()
            ' HA and TA are swapped between the two cases (1/2 and 2/1), so only a search matching
            ' both fields picks out one case.
            arrCases(i).HA = (i + 1).ToString()
            arrCases(i).TA = (2 - i).ToString()
        Next
        ' Only the second case gets an application date (yesterday), which gives it stage APPL and
        ' tells it apart in stage searches.
        arrCases(1).AppDate = DaysFromToday(-1)
        SaveCase(arrCases(0))
        SaveCase(arrCases(1))
        Return arrCases
    End Function

    <Fact>
    Public Sub GetCases_ClientTextFiltersMatchContains()
        Dim strToken As String = ""
        Dim arrCases() As EC_Case = SaveTwoCases(strToken)
        Dim objCases As New CC_Case

        Assert.Equal({arrCases(0).CaseID, arrCases(1).CaseID}, CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken)))
        ' Dropping the token's first three characters and adding more text still matches only the
        ' first client, so surname search matches by substring.
        Assert.Equal({arrCases(0).CaseID}, CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken.Substring(3) & "Smi")))
        Assert.Equal({arrCases(1).CaseID}, CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken, strAddress:="Elm")))
        Assert.Equal({arrCases(0).CaseID}, CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken, strPostcode:="1AA")))
        ' Page 2 with a page size of 1 holds just the second case, while TOTAL still counts both
        ' matches. CaseIDs is avoided here because its total check would fail on a partial page.
        Dim objPage As DataSet = objCases.GetCases(2, 1, "0", strSurname:=strToken)
        Assert.Equal({arrCases(1).CaseID}, Column(objPage.Tables(0), "CASEID"))
        Assert.Equal(2, CInt(objPage.Tables(1).Rows(0)("TOTAL")))
    End Sub

    <Fact>
    Public Sub GetCases_CodeFiltersMatchExactly()
        Dim strToken As String = ""
        Dim arrCases() As EC_Case = SaveTwoCases(strToken)
        Dim objCases As New CC_Case
        Dim objSecond As EC_Case = arrCases(1)
        Dim lstExpected As New List(Of String) From {objSecond.CaseID}

        Assert.Equal(lstExpected, CaseIDs(objCases.GetCases(1, 10, "0", strCaseID:=objSecond.CaseID)))
        Assert.Equal(lstExpected, CaseIDs(objCases.GetCases(1, 10, "0", strRefNum:=objSecond.OGRefNum)))
        Assert.Equal(lstExpected, CaseIDs(objCases.GetCases(1, 10, "0", strGT:=objSecond.GrantTypeId)))
        Assert.Equal(lstExpected, CaseIDs(objCases.GetCases(1, 10, "0", strGO:=objSecond.GrantOfficeId)))
        Assert.Equal(lstExpected, CaseIDs(objCases.GetCases(1, 10, "0", strContractorID:=objSecond.ContractorId)))
        Assert.Equal(lstExpected, CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken, strStage:="APPL")))
        ' HA and TA must both match, since the filters combine; the next line's 2/2 pair matches
        ' neither case.
        Assert.Equal(lstExpected, CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken, strHA:="2", strTA:="1")))
        Assert.Empty(CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken, strHA:="2", strTA:="2")))
        Assert.Empty(CaseIDs(objCases.GetCases(1, 10, "0", strSurname:=strToken, strStatus:="CL")))
    End Sub

    <Fact>
    Public Sub GetCases_SimultaneousFlagsAlsoSearchTheSimultaneousRefAndGrantType()
        Dim objCase As EC_Case = NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice().GrantOfficeID)
        objCase.OGSGrantTypeId = SaveNewGrantType("Simultaneous", "10").GrantTypeID
        SaveCase(objCase)
        Dim objCases As New CC_Case

        ' The simultaneous reference number is searched only when its flag is "1"; the same rule
        ' applies to the simultaneous grant type below.
        Assert.Empty(CaseIDs(objCases.GetCases(1, 10, "0", strRefNum:=objCase.OGSRefNum, strSimRefNum:="0")))
        Assert.Equal({objCase.CaseID}, CaseIDs(objCases.GetCases(1, 10, "0", strRefNum:=objCase.OGSRefNum, strSimRefNum:="1")))
        Assert.Empty(CaseIDs(objCases.GetCases(1, 10, "0", strGT:=objCase.OGSGrantTypeId, strSimGT:="0")))
        Assert.Equal({objCase.CaseID}, CaseIDs(objCases.GetCases(1, 10, "0", strGT:=objCase.OGSGrantTypeId, strSimGT:="1")))
    End Sub

    <Fact>
    Public Sub GetCases_FromMyCasesLeavesOutCancelledAndClosedCases()
        Dim objClient As EC_Client = SaveNewClient()
        Dim strOffice As String = SaveNewGrantOffice().GrantOfficeID
        Dim lstCaseIDs As New List(Of String)
        For Each strStatus As String In New String() {"OP", "CA", "CL"}
            Dim objCase As EC_Case = NewCase(objClient.ApplIDN, strOffice)
            objCase.Status = strStatus
            lstCaseIDs.Add(SaveCase(objCase).CaseID)
        Next

        ' Flag "0" lists every status, in save order; flag "1" keeps only the open case.
        Assert.Equal(lstCaseIDs, CaseIDs(New CC_Case().GetCases(1, 10, "0", strSurname:=objClient.Surname)))
        Assert.Equal({lstCaseIDs(0)}, CaseIDs(New CC_Case().GetCases(1, 10, "1", strSurname:=objClient.Surname)))
    End Sub

    <Fact>
    Public Sub GetNumberCases_AdministratorCountsAllAndAdvisorOnlyAdvisedOffices()
        ' The office tied to USER_OTHER_ADVISOR is the one that advisor's counts cover; the other
        ' office, tied to USER_ADVISOR, should not be counted for them.
        Dim strAdvised As String = SaveNewGrantOffice(USER_OTHER_ADVISOR).GrantOfficeID
        Dim strOther As String = SaveNewGrantOffice(USER_ADVISOR).GrantOfficeID
        Dim strApplIDN As String = SaveNewClient().ApplIDN
        Dim objCases As New CC_Case
        ' The counts before saving are the baselines. Saving two open cases (one in each office)
        ' and one closed case in the advised office adds +2, +3, +1 and +2 to the four counts.
        Dim arrBefore() As Integer = {objCases.GetNumberCases("AD", "OP"), objCases.GetNumberCases("AD", ""), _
                                      objCases.GetNumberCases("AV", "OP", USER_OTHER_ADVISOR), objCases.GetNumberCases("AV", "", USER_OTHER_ADVISOR)}
        SaveCase(NewCase(strApplIDN, strAdvised))
        SaveCase(NewCase(strApplIDN, strOther))
        Dim objClosed As EC_Case = NewCase(strApplIDN, strAdvised)
        objClosed.Status = "CL"
        SaveCase(objClosed)

        Assert.Equal(arrBefore(0) + 2, objCases.GetNumberCases("AD", "OP"))
        Assert.Equal(arrBefore(1) + 3, objCases.GetNumberCases("AD", ""))
        Assert.Equal(arrBefore(2) + 1, objCases.GetNumberCases("AV", "OP", USER_OTHER_ADVISOR))
        Assert.Equal(arrBefore(3) + 2, objCases.GetNumberCases("AV", "", USER_OTHER_ADVISOR))
    End Sub

    <Fact>
    Public Sub DeleteCase_IsNoLongerReadFoundOrCounted()
        Dim objCase As EC_Case = SaveCase(NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice().GrantOfficeID))
        Dim nBefore As Integer = New CC_Case().GetNumberCases("AD", "OP")

        Assert.True(New CC_Case().DeleteCase(objCase))

        Assert.Null(New CC_Case().GetCaseByID(objCase.CaseID).CaseID)
        Assert.False(New CC_Case().CaseExists(objCase.CaseID))
        Assert.Empty(CaseIDs(New CC_Case().GetCases(1, 10, "0", strCaseID:=objCase.CaseID)))
        ' The administrator's open count drops by one, so the deleted case was counted as open.
        Assert.Equal(nBefore - 1, New CC_Case().GetNumberCases("AD", "OP"))
    End Sub

    <Fact>
    Public Sub GetClients_VisitedRangeFindsClientsWithACaseVisitedInIt()
        Dim strToken As String = ""
        Dim arrCases() As EC_Case = SaveTwoCases(strToken)
        arrCases(0).OGCVisited = "15/06/2025"
        arrCases(1).OGCVisited = "15/06/2024"
        UpdateCase(arrCases(0))
        UpdateCase(arrCases(1))
        Dim objClients As New CC_Client

        ' Both bounds include their dates: a range ending on 15/06/2025 still finds a visit on
        ' that day. The next two lines show that either bound may be left out.
        Assert.Equal({arrCases(0).ApplIDN}, ClientTests.Found(objClients.GetClients(1, 10, strToken, strIniVisited:="01/06/2025", strFinalVisited:="15/06/2025")))
        Assert.Equal({arrCases(1).ApplIDN}, ClientTests.Found(objClients.GetClients(1, 10, strToken, strFinalVisited:="31/12/2024")))
        Assert.Equal({arrCases(0).ApplIDN}, ClientTests.Found(objClients.GetClients(1, 10, strToken, strIniVisited:="01/01/2025")))
    End Sub

    <Fact>
    Public Sub UpdateClient_NewApplIDNKeepsTheClientsCases()
        Dim objClient As EC_Client = SaveNewClient()
        Dim strOldApplIDN As String = objClient.ApplIDN
        Dim objCase As EC_Case = SaveCase(NewCase(strOldApplIDN, SaveNewGrantOffice().GrantOfficeID))
        objClient.ApplIDN = New CC_Client().GetGeneratedClientID()

        ' UpdateClient takes the old ApplIDN to find the client. Its cases must follow the new ID,
        ' as the read-back checks.
        Assert.True(New CC_Client().UpdateClient(strOldApplIDN, objClient))

        Assert.Equal(objClient.ApplIDN, New CC_Case().GetCaseByID(objCase.CaseID).ApplIDN)
    End Sub

End Class
