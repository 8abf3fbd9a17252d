Imports System.Xml.Linq

Public Class ImportExportTests

    ''' <summary>
    ''' The login passed to ImportCases must come back as each imported case's ChangedBy and in the
    ''' import's log message.
    ''' </summary>
    Private Const ADVISOR_LOGIN As String = "advisor2"

    <Fact>
    Public Sub GetWorkOffline_AdvisorGetsOpenCasesOfAdvisedOfficesAndAdministratorAllOpen()
        Dim strApplIDN As String = SaveNewClient().ApplIDN
        ' Three cases of one client: open in an office USER_OTHER_ADVISOR advises, closed in that
        ' office, and open in an office saved without advisors.
        Dim objAdvised As EC_Case = SaveCase(NewCase(strApplIDN, SaveNewGrantOffice(USER_OTHER_ADVISOR).GrantOfficeID))
        Dim objClosed As EC_Case = NewCase(strApplIDN, objAdvised.GrantOfficeId)
        objClosed.Status = "CL"
        SaveCase(objClosed)
        Dim objElsewhere As EC_Case = SaveCase(NewCase(strApplIDN, SaveNewGrantOffice().GrantOfficeID))

        ' Under AV only open cases of advised offices are listed; under AD every open case is, and
        ' closed cases appear for neither.
        Dim lstAdvisor As List(Of String) = Column(New CC_Case().GetWorkOffline(USER_OTHER_ADVISOR, "AV").Tables(0), "CASEID")
        Dim lstAdministrator As List(Of String) = Column(New CC_Case().GetWorkOffline(USER_ADMIN, "AD").Tables(0), "CASEID")

        Assert.Contains(objAdvised.CaseID, lstAdvisor)
        Assert.DoesNotContain(objClosed.CaseID, lstAdvisor)
        Assert.DoesNotContain(objElsewhere.CaseID, lstAdvisor)
        Assert.Contains(objAdvised.CaseID, lstAdministrator)
        Assert.Contains(objElsewhere.CaseID, lstAdministrator)
        Assert.DoesNotContain(objClosed.CaseID, lstAdministrator)
    End Sub

    <Fact>
    Public Sub ImportCases_OfflineEditsOfTheWorkOfflineXmlComeBackWithTheStageRecomputed()
        Dim objCase As EC_Case = NewCase(SaveNewClient().ApplIDN, SaveNewGrantOffice(USER_OTHER_ADVISOR).GrantOfficeID)
        ' Both dates start blank, so the stage after import can only come from the dates set
        ' offline.
        objCase.OGCContact = ""
        objCase.OGCVisited = ""
        SaveCase(objCase)
        ' The work-offline DataSet is turned into XML, cut to this case's Table element, and given
        ' two dates in the offset date-time form that DataSet XML uses, as an offline copy would
        ' be.
        Dim objXml As XDocument = XDocument.Parse(New CC_Case().GetWorkOffline(USER_OTHER_ADVISOR, "AV").GetXml())
        objXml.Root.Elements("Table").Where(Function(objTable) objTable.Element("CASEID").Value <> objCase.CaseID).Remove()
        objXml.Root.Element("Table").SetElementValue("OGCCONTACT", DateTime.Today.AddDays(-20).ToString("yyyy-MM-dd") & "T00:00:00+00:00")
        objXml.Root.Element("Table").SetElementValue("OGCVISITED", DateTime.Today.AddDays(-10).ToString("yyyy-MM-dd") & "T00:00:00+00:00")
        Dim strErrorMsg As String = ""

        ' The 1 and 0 are counts recorded for the import, the cases sent and those with invalid
        ' format, as the 4 and 1 in ImportWithErrors later show in the summary.
        Assert.True(New CC_Case().ImportCases(objXml.ToString(), "AV", USER_OTHER_ADVISOR, ADVISOR_LOGIN, "offline.xml", 1, 0, strErrorMsg), strErrorMsg)

        ' On success strErrorMsg holds the new import log ID instead of an error, hence the digits
        ' check here and the CInt in ImportWithErrors.
        Assert.Matches("^[0-9]+$", strErrorMsg)
        Dim objRead As EC_Case = New CC_Case().GetCaseByID(objCase.CaseID)
        Assert.Equal(DaysFromToday(-20), objRead.OGCContact)
        Assert.Equal(DaysFromToday(-10), objRead.OGCVisited)
        ' With contact and visit dates now set, the stage must be recomputed as CONT.
        Assert.Equal("CONT", objRead.Stage)
        Assert.Equal(ADVISOR_LOGIN, objRead.ChangedBy)
    End Sub

    Private Shared Function Table(ByVal strCaseID As String, ByVal strVisited As String) As String
        Return "<Table><CASEID>" & strCaseID & "</CASEID><OGCVISITED>" & strVisited & "</OGCVISITED></Table>"
    End Function

    ''' <summary>
    ''' Imports four cases: one good, one unknown, one of an office the advisor does not advise and
    ''' one with a bad date. Returns the import's ID and the four case IDs in that order.
    ''' </summary>
    Private Shared Function ImportWithErrors(ByRef arrCaseIDs() As String) As Integer
        Dim strApplIDN As String = SaveNewClient().ApplIDN
        Dim strOffice As String = SaveNewGrantOffice(USER_OTHER_ADVISOR).GrantOfficeID
        ' Case 999998 is expected to exist nowhere, the third case lies in an office without
        ' advisors, and the fourth gets a date with an impossible month and day.
        arrCaseIDs = {SaveCase(NewCase(strApplIDN, strOffice)).CaseID, "999998", _
                      SaveCase(NewCase(strApplIDN, SaveNewGrantOffice().GrantOfficeID)).CaseID, _
                      SaveCase(NewCase(strApplIDN, strOffice)).CaseID}
        Dim strXml As String = "<NewDataSet>" & Table(arrCaseIDs(0), "2026-01-02T00:00:00+00:00") & Table(arrCaseIDs(1), "2026-01-02T00:00:00+00:00") & _
                               Table(arrCaseIDs(2), "2026-01-02T00:00:00+00:00") & Table(arrCaseIDs(3), "2026-13-45T00:00:00") & "</NewDataSet>"
        Dim strErrorMsg As String = ""
        ' The import returns True though three of four cases fail, so failures are logged per case
        ' rather than failing the batch.
        Assert.True(New CC_Case().ImportCases(strXml, "AV", USER_OTHER_ADVISOR, ADVISOR_LOGIN, "errors.xml", 4, 1, strErrorMsg), strErrorMsg)
        Return CInt(strErrorMsg)
    End Function

    <Fact>
    Public Sub ImportCases_ImportsTheGoodCaseOnlyWhenOthersFail()
        Dim arrCaseIDs() As String = Nothing
        ImportWithErrors(arrCaseIDs)

        Assert.Equal("02/01/2026", New CC_Case().GetCaseByID(arrCaseIDs(0)).OGCVisited)
        ' The failed cases keep the visited date they were saved with, expected to be 350 days
        ' ago.
        Assert.Equal(DaysFromToday(-350), New CC_Case().GetCaseByID(arrCaseIDs(2)).OGCVisited)
        Assert.Equal(DaysFromToday(-350), New CC_Case().GetCaseByID(arrCaseIDs(3)).OGCVisited)
    End Sub

    <Fact>
    Public Sub GetLogImport_GivesTheOneLineMessage()
        Dim nLogImportID As Integer = ImportWithErrors(Nothing)

        Dim strMessage As String = New CC_Case().GetLogImport(nLogImportID)

        Assert.Contains("errors.xml", strMessage)
        Assert.Contains(ADVISOR_LOGIN, strMessage)
        Assert.DoesNotContain(vbLf, strMessage)
    End Sub

    <Fact>
    Public Sub GetSummaryImport_GivesTheCounts()
        Dim nLogImportID As Integer = ImportWithErrors(Nothing)

        Dim objRow As DataRow = New CC_Case().GetSummaryImport(nLogImportID).Tables(0).Rows(0)

        ' Worked counts: 4 cases sent, 1 flagged invalid format by the caller, 1 imported, and 3
        ' errors, one each for the unknown, unadvised and badly dated cases.
        Assert.Equal({4, 1, 1, 3}, {CInt(objRow("NUMCASES")), CInt(objRow("NUMINVFORMAT")), CInt(objRow("NUMIMPORTED")), CInt(objRow("NUMERRORS"))})
    End Sub

    <Fact>
    Public Sub GetErrorImport_GivesOneRowPerErrorWithItsTotal()
        Dim nLogImportID As Integer = ImportWithErrors(Nothing)

        Dim objErrors As DataTable = New CC_Case().GetErrorImport(nLogImportID).Tables(0)

        Assert.Equal({"1", "2", "3"}, Column(objErrors, "ERRORID"))
        Assert.Equal({"1", "1", "1"}, Column(objErrors, "TOTAL"))
        Assert.Equal("Case not found", CStr(objErrors.Rows(0)("DESCRIPTION")))
    End Sub

    <Fact>
    Public Sub GetDetailErrorsImport_GivesTheCasesOfOneError()
        Dim arrCaseIDs() As String = Nothing
        Dim nLogImportID As Integer = ImportWithErrors(arrCaseIDs)

        ' Error 2 lists only the case in the unadvised office, and error 3 only the badly dated
        ' one.
        Assert.Equal({arrCaseIDs(2)}, Column(New CC_Case().GetDetailErrorsImport(nLogImportID, 2).Tables(0), "CASEID"))
        Assert.Equal({arrCaseIDs(3)}, Column(New CC_Case().GetDetailErrorsImport(nLogImportID, 3).Tables(0), "CASEID"))
    End Sub

    <Fact>
    Public Sub GetBatchInf_ListsTheImportsNewestFirst()
        Dim nFirst As Integer = ImportWithErrors(Nothing)
        Dim nSecond As Integer = ImportWithErrors(Nothing)

        Dim lstIDs As List(Of String) = Column(New CC_Case().GetBatchInf().Tables(0), "LOGIMPORTID")

        ' Only the first two rows are compared, as other imports may be listed too; the second
        ' import must come first.
        Assert.Equal({nSecond.ToString(), nFirst.ToString()}, lstIDs.Take(2))
    End Sub

    <Fact>
    Public Sub GetCasestoExport_FiltersOnTheDateAddedAndTheStatus()
        Dim strApplIDN As String = SaveNewClient().ApplIDN
        Dim strOpen As String = SaveCase(NewCase(strApplIDN, SaveNewGrantOffice().GrantOfficeID)).CaseID
        Dim objClosed As EC_Case = NewCase(strApplIDN, SaveNewGrantOffice().GrantOfficeID)
        objClosed.Status = "CL"
        Dim strClosed As String = SaveCase(objClosed).CaseID
        Dim objCases As New CC_Case

        ' Both cases were added today. CL keeps only the closed case, a blank status keeps both, a
        ' blank bound leaves that side open, and a start of tomorrow finds neither.
        Assert.Equal({False, True}, Found(objCases.GetCasestoExport(DaysFromToday(0), DaysFromToday(0), "CL"), strOpen, strClosed))
        Assert.Equal({False, True}, Found(objCases.GetCasestoExport(DaysFromToday(0), "", "CL"), strOpen, strClosed))
        Assert.Equal({True, True}, Found(objCases.GetCasestoExport("", DaysFromToday(0), ""), strOpen, strClosed))
        Assert.Equal({False, False}, Found(objCases.GetCasestoExport(DaysFromToday(1), "", ""), strOpen, strClosed))
    End Sub

    <Fact>
    Public Sub GetQuerytoExport_FiltersTheNamedDateColumn()
        Dim strApplIDN As String = SaveNewClient().ApplIDN
        Dim strOffice As String = SaveNewGrantOffice().GrantOfficeID
        Dim objInRange As EC_Case = NewCase(strApplIDN, strOffice)
        objInRange.AppDate = "15/05/2025"
        Dim objOutOfRange As EC_Case = NewCase(strApplIDN, strOffice)
        objOutOfRange.AppDate = "15/05/2024"
        SaveCase(objInRange)
        SaveCase(objOutOfRange)
        Dim objCases As New CC_Case

        ' The end day of the range is included, since the in-range case falls on it; an unknown
        ' column name gives no rows rather than an error.
        Assert.Equal({True, False}, Found(objCases.GetQuerytoExport("01/05/2025", "15/05/2025", "APPDATE"), objInRange.CaseID, objOutOfRange.CaseID))
        Assert.Empty(objCases.GetQuerytoExport("", "", "NOSUCHDATE").Tables(0).Rows)
    End Sub

    ''' <summary>
    ''' Returns, in argument order, whether each case ID is in the export's first table.
    ''' </summary>
    Private Shared Function Found(ByVal objExport As DataSet, ByVal ParamArray arrCaseIDs() As String) As Boolean()
        Dim lstFound As List(Of String) = Column(objExport.Tables(0), "CASEID")
        Return arrCaseIDs.Select(Function(strCaseID) lstFound.Contains(strCaseID)).ToArray()
    End Function

End Class
