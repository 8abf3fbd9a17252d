' Builds the rows the tests need through the library itself, on a database that earlier runs may
' have filled: keys the caller chooses are taken from the first free one.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestData

    Public Const USER_ADMIN As Integer = 1
    Public Const USER_ADVISOR As Integer = 2
    Public Const USER_OTHER_ADVISOR As Integer = 3
    ''' <summary>
    ''' Digits come first and the 26 letters follow, so Substring(10) starts at "A".
    ''' </summary>
    Private Const KEY_CHARACTERS As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    Public Function UniqueText(ByVal strPrefix As String) As String
        ' The "N" format has no hyphens, so the result is the prefix plus 8 hex digits, for
        ' example "Office 3f2a9c1b". FindID relies on such names to locate a saved row again.
        Return strPrefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Public Function DaysFromToday(ByVal nDays As Integer) As String
        ' Uses the same day/month/year layout as the fixed dates below, so DaysFromToday(-1) gives
        ' yesterday's date in that form.
        Return DateTime.Today.AddDays(nDays).ToString("dd/MM/yyyy")
    End Function

    Public Function SaveNewGrantType(ByVal strDescription As String, ByVal strThreshold As String) As EC_GrantType
        Dim objGrantType As New EC_GrantType
        Dim objGrantTypes As New CC_GrantType
        With objGrantType
            .Description = strDescription
            .Threshold = strThreshold
            .AddedBy = "tester"
            .ChangedBy = "tester"
            ' Candidate IDs run "TA0", "TA1" … "TAZ", "TB0" … "TZZ", which is 26 × 36 = 936 tries.
            ' The first save that succeeds ends the search, so earlier runs that used low IDs are
            ' skipped over.
            For Each chrFirst As Char In KEY_CHARACTERS.Substring(10)
                For Each chrSecond As Char In KEY_CHARACTERS
                    Dim strErrorMsg As String = ""
                    .GrantTypeID = "T" & chrFirst & chrSecond
                    If objGrantTypes.SaveGrantType(objGrantType, strErrorMsg) Then Return objGrantType
                    ' Any failure other than a duplicate key fails the test at once instead of
                    ' moving on to the next ID.
                    Assert.Contains("Duplicate entry", strErrorMsg)
                Next
            Next
        End With
        ' Reached only when every candidate ID was rejected as a duplicate.
        Throw New InvalidOperationException("No free grant type ID left")
    End Function

    Public Function SaveNewGrantOffice(ByVal ParamArray arrUserIDs() As Integer) As EC_GrantOffice
        Dim objOffice As New EC_GrantOffice
        Dim objOffices As New CC_GrantOffice
        With objOffice
            .Name = UniqueText("Office ")
            .Address = "1 High Street"
            .Postcode = "AB1 2CD"
            .AddedBy = "tester"
            .ChangedBy = "tester"
            .Advisors = Advisors(arrUserIDs)
            ' Substring(10, 25) gives the letters A to Y, so IDs run "A0" … "YZ", which is 25 × 36
            ' = 900 tries.
            For Each chrFirst As Char In KEY_CHARACTERS.Substring(10, 25)
                For Each chrSecond As Char In KEY_CHARACTERS
                    Dim strErrorMsg As String = ""
                    .GrantOfficeID = chrFirst & chrSecond
                    If objOffices.SaveGrantOffice(objOffice, strErrorMsg) Then Return objOffice
                    ' The message must name this exact ID as the duplicate, so a clash on some
                    ' other unique column fails the test.
                    Assert.Contains("Duplicate entry '" & .GrantOfficeID & "'", strErrorMsg)
                Next
            Next
        End With
        Throw New InvalidOperationException("No free grant office ID left")
    End Function

    Public Function Advisors(ByVal arrUserIDs() As Integer) As EC_GrantOffice_Advisor()
        ' A call with no user IDs passes an empty ParamArray, so the office is saved with Advisors
        ' set to Nothing rather than to an empty array.
        If arrUserIDs.Length = 0 Then Return Nothing
        ' VB arrays are declared by their upper bound, so Length - 1 gives exactly one slot per
        ' user ID.
        Dim arrAdvisors(arrUserIDs.Length - 1) As EC_GrantOffice_Advisor
        For i As Integer = 0 To arrUserIDs.Length - 1
            arrAdvisors(i) = New EC_GrantOffice_Advisor
            arrAdvisors(i).UserID = arrUserIDs(i)
        Next
        Return arrAdvisors
    End Function

    Public Function NewContractor() As EC_Contractor
        Dim objContractor As New EC_Contractor
        With objContractor
            ' The unique company name is the only key that SaveNewContractor can use to find the
            ' saved row.
            .CompanyName = UniqueText("Builders ")
            .Address = "2 Mill Lane"
            .Telephone = "01234567890"
            .Fax = "0123456789"
            .Email = "office@builders.test"
            .Mobile = "07700900123"
            .Location = "NO"
            .VATReg = "1"
            .WarrantyID = "W5"
            .VATNumber = "GB1234567"
            .ContactName = "Pat Builder"
            .ValueWork = "15000.50"
            .Postcode = "CD3 4EF"
            .AddedBy = "tester"
            .ChangedBy = "tester"
        End With
        Return objContractor
    End Function

    ''' <summary>
    ''' SaveContractor does not hand back the new ID, so it is found in the full list by the unique
    ''' company name.
    ''' </summary>
    Public Function SaveNewContractor() As EC_Contractor
        Dim objContractor As EC_Contractor = NewContractor()
        Assert.True(New CC_Contractor().SaveContractor(objContractor))
        ' The (0, 0) arguments request the full list, as in AssertSecondPageAndTotal. The ID is
        ' then taken from the single row that carries this company name.
        objContractor.ContractorId = FindID(New CC_Contractor().GetContractors(0, 0), "COMPANYNAME", objContractor.CompanyName, "CONTRACTORID")
        Return objContractor
    End Function

    Public Function NewProfessional(ByVal strProfession As String) As EC_Professional
        Dim objProfessional As New EC_Professional
        With objProfessional
            ' The unique surname is what SaveNewProfessional matches on to recover the new
            ' ProfessionalID.
            .Surname = UniqueText("Prof")
            .Name = "Alex"
            .Profession = strProfession
            .Telephone = "01234000111"
            .Address = "3 Church Road"
            .Postcode = "EF5 6GH"
            .Email = "alex@practice.test"
            .Mobile = "07700900456"
            .AddedBy = "tester"
            .ChangedBy = "tester"
        End With
        Return objProfessional
    End Function

    Public Function SaveNewProfessional(ByVal strProfession As String) As EC_Professional
        Dim objProfessional As EC_Professional = NewProfessional(strProfession)
        Assert.True(New CC_Professional().SaveProfessional(objProfessional))
        objProfessional.ProfessionalID = FindID(New CC_Professional().GetProfessionals(0, 0), "SURNAME", objProfessional.Surname, "PROFESSIONALID")
        Return objProfessional
    End Function

    Public Function FindID(ByVal objDataSet As DataSet, ByVal strColumn As String, ByVal strValue As String, ByVal strIDColumn As String) As Integer
        ' The filter is an equality on a quoted string, for example SURNAME = 'Prof3f2a9c1b'.
        Dim arrRows() As DataRow = objDataSet.Tables(0).Select(strColumn & " = '" & strValue & "'")
        ' Fails unless exactly one row matches, so a duplicated name stops the test instead of
        ' returning the wrong ID.
        Assert.Single(arrRows)
        Return CInt(arrRows(0)(strIDColumn))
    End Function

    Public Function NewClient(ByVal strApplIDN As String) As EC_Client
        Dim objClient As New EC_Client
        With objClient
            .ApplIDN = strApplIDN
            .Title = "MS"
            .Surname = UniqueText("Client")
            .Name = "Jane"
            .MaritalStatus = "WI"
            .Telephone = "01234222333"
            .Mobile = "07700900789"
            .Address = "4 Station Road"
            .Postcode = "GH7 8IJ"
            .Email = "jane@home.test"
            .Ethnicity = "WB"
            .Religion = "CH"
            .Gender = "F"
            .ApplDOB = "03/04/1950"
            .PartDOB = "25/12/1948"
            .PartIDN = "123456789"
            .Pension = "1"
            .OccupPension = "0"
            .PensionCredit = "1"
            .IncomeSupport = "0"
            .OtherIncome = "0"
            .Savings = "1"
            .SavingAmount = "2500.75"
            .OtherOccupants = "1"
            .AgeProperty = "80"
            .PropertyType = "HO"
            .Tenure = "OO"
            .Mortgage = "0"
            .LoftInsulation = "1"
            .DeedOrganized = "1"
            .NameDeed = "Jane Client"
            .WhereHeld = "Solicitor"
            .ProveTitle = "1"
            .MortConsent = "0"
            .LandConsent = "1"
            .TenancyAgree = "0"
            .ContactName1 = "First Contact"
            .ContactName2 = "Second Contact"
            .ContactName3 = "Third Contact"
            .Comments = "Needs a stair lift"
            .AddedBy = "tester"
            .ChangedBy = "tester"
        End With
        Return objClient
    End Function

    Public Function SaveNewClient() As EC_Client
        ' The applicant ID is taken from the library's generator before the save, and the same ID
        ' becomes the client's key.
        Dim objClient As EC_Client = NewClient(New CC_Client().GetGeneratedClientID())
        Dim strErrorMsg As String = ""
        ' The library's error text becomes the assertion message, so a failed save reports its
        ' reason.
        Assert.True(New CC_Client().SaveClient(objClient, strErrorMsg), strErrorMsg)
        Return objClient
    End Function

    ''' <summary>
    ''' A case with every field filled, referred a year ago, contacted and visited, and no later
    ''' milestone.
    ''' </summary>
    Public Function NewCase(ByVal strApplIDN As String, ByVal strGrantOfficeID As String) As EC_Case
        Dim objCase As New EC_Case
        With objCase
            .ApplIDN = strApplIDN
            .Status = "OP"
            .ReasonId = "NE"
            .Reminder = "1"
            .GrantOfficeId = strGrantOfficeID
            ' The referral, contact and visit dates are set relative to today, so their age in
            ' days is the same on every run. The later dates are fixed literals.
            .OGRefSche = DaysFromToday(-365)
            .OGCContact = DaysFromToday(-360)
            .OGCVisited = DaysFromToday(-350)
            ' The amendment date and both grant type IDs are left blank, while every other field
            ' is filled.
            .OGAmdSche = ""
            .HA = "1"
            .TA = "2"
            .GrantTypeId = ""
            .OGRefNum = UniqueText("R")
            .OGSimult = "0"
            .OGSGrantTypeId = ""
            .OGSRefNum = UniqueText("S")
            .ArchSPReq = "01/02/2025"
            .ArchSPRec = "05/02/2025"
            .ArchWDReq = "10/02/2025"
            .ArchWDRec = "15/02/2025"
            .ArchBControl = "1"
            .CDProof = "1"
            .CDProofReq = "01/03/2025"
            .CDProofRec = "02/03/2025"
            .CDLandCons = "1"
            .CDLandReq = "03/03/2025"
            .CDLandRec = "04/03/2025"
            .CDMortCons = "0"
            .CDMortReq = "05/03/2025"
            .CDMortRec = "06/03/2025"
            .AppSL20A = "1"
            .AppSl20B = "0"
            .AppSL20C = "1"
            .AppSL20Req = "07/03/2025"
            .AppSL20Rec = "08/03/2025"
            .AppMoney = "1"
            .AppMoneyDesc = "Client pays the difference"
            .AppClientPortion = "250.00"
            .AppFoldInt = "12.50"
            .SL21ConfAssig = "09/03/2025"
            .WCFinalInv = "1"
            .WCNICEIC = "1"
            .WCHR7 = "0"
            .WCOtherDoc = "1"
            .WCDescDoc = "Building control certificate"
            .WCBControl = "1"
            .WCCommCard = "0"
            .WCCompCard = "1"
            .WCSnag = "0"
            .WCOverCost = "100.25"
            .WCGrant = "5000.00"
            .WCSOverCost = "50.75"
            .WCSGrant = "1000.00"
            .WCDateRec = "10/03/2025"
            .Comments = "Ground floor bathroom"
            .AddedBy = "tester"
            .ChangedBy = "tester"
        End With
        Return objCase
    End Function

    ''' <summary>
    ''' Only builds the estimate object; nothing here saves it.
    ''' </summary>
    Public Function Estimate(ByVal nContractorID As Integer, ByVal strDateReq As String, ByVal strDateRec As String, ByVal strNewEstimate As String) As EC_CoEstimates
        Dim objEstimate As New EC_CoEstimates
        With objEstimate
            .ContractorID = nContractorID
            .DateReq = strDateReq
            .DateRec = strDateRec
            .NewEstimate = strNewEstimate
        End With
        Return objEstimate
    End Function

    Public Function SaveCase(ByVal objCase As EC_Case) As EC_Case
        Dim strErrorMsg As String = ""
        ' The library's error text is shown if the save fails. The returned case is the same
        ' object that was passed in.
        Assert.True(New CC_Case().SaveCase(objCase, "W", strErrorMsg), strErrorMsg)
        Return objCase
    End Function

    Public Function UpdateCase(ByVal objCase As EC_Case) As EC_Case
        Dim strErrorMsg As String = ""
        Assert.True(New CC_Case().UpdateCase(objCase, "W", strErrorMsg), strErrorMsg)
        Return objCase
    End Function

    ''' <summary>
    ''' Page 2 of one row a page holds the second row of the full list (the same key, its first
    ''' column), and its TOTAL counts every row the list holds.
    ''' </summary>
    Public Sub AssertSecondPageAndTotal(ByVal fnList As Func(Of Integer, Integer, DataSet))
        Dim objAll As DataTable = fnList(0, 0).Tables(0)
        ' The first call gives the whole list. This call asks for page 2 with one row per page, so
        ' with rows X, Y, Z it must return only Y, and its second table's TOTAL must be 3.
        Dim objPage As DataSet = fnList(2, 1)
        Assert.Equal(1, objPage.Tables(0).Rows.Count)
        Assert.Equal(objAll.Rows(1)(0), objPage.Tables(0).Rows(0)(0))
        Assert.Equal(objAll.Rows.Count, CInt(objPage.Tables(1).Rows(0)("TOTAL")))
    End Sub

    ''' <summary>
    ''' Compares every String property of two entities of the same class.
    ''' </summary>
    Public Sub AssertSameFields(ByVal objExpected As Object, ByVal objActual As Object)
        For Each objProperty As Reflection.PropertyInfo In objExpected.GetType().GetProperties()
            ' Only String properties are compared, so integer IDs such as ContractorId are never
            ' checked. The shared Equals treats two Nothing values as equal but Nothing and "" as
            ' different.
            If objProperty.PropertyType Is GetType(String) Then
                Assert.True(Equals(objProperty.GetValue(objExpected), objProperty.GetValue(objActual)), _
                            objProperty.Name & ": " & objProperty.GetValue(objExpected) & " <> " & objProperty.GetValue(objActual))
            End If
        Next
    End Sub

    Public Function Column(ByVal objTable As DataTable, ByVal strColumn As String) As List(Of String)
        Dim lstValues As New List(Of String)
        For Each objRow As DataRow In objTable.Rows
            ' A database null becomes Nothing. Other values are converted to text and trimmed, so
            ' a padded "VISIT   " compares equal to "VISIT" in the expected array.
            lstValues.Add(If(objRow(strColumn) Is DBNull.Value, Nothing, CStr(objRow(strColumn)).Trim()))
        Next
        Return lstValues
    End Function

End Module
