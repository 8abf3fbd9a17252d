' A calling program of CAMS_BL: a new client with a case and one contractor estimate, the case read
' back, and the first page of the case list.
Module Program

    Sub Main()
        Dim objClients As New CC_Client
        Dim objContractors As New CC_Contractor
        Dim objCases As New CC_Case
        Dim strErrorMsg As String = ""
        ' The slash in a custom format is the current culture's date separator, so on a culture
        ' that uses dots this text has dots. The review date below is formatted the same way.
        Dim strToday As String = DateTime.Today.ToString("dd/MM/yyyy")

        Dim objClient As New EC_Client
        With objClient
            .ApplIDN = objClients.GetGeneratedClientID()
            .Title = "MR"
            .Surname = "Example"
            .Name = "Sam"
            .Address = "1 Example Street"
            .Postcode = "EX1 1EX"
            .ApplDOB = "01/02/1945"
            .AddedBy = "example"
            .ChangedBy = "example"
        End With
        ' Each Save call returns False on failure and leaves its message in strErrorMsg, which is
        ' raised as an exception here, so later steps do not run after a failed save.
        If Not objClients.SaveClient(objClient, strErrorMsg) Then Throw New ApplicationException(strErrorMsg)

        Dim objContractor As New EC_Contractor
        With objContractor
            ' Putting the client ID in the name keeps it apart from contractors of earlier runs,
            ' so the lookup by name below finds this one.
            .CompanyName = "Example Builders " & objClient.ApplIDN
            .Telephone = "01234567890"
            .AddedBy = "example"
            .ChangedBy = "example"
        End With
        If Not objContractors.SaveContractor(objContractor, strErrorMsg) Then Throw New ApplicationException(strErrorMsg)
        ' SaveContractor hands no ID back, so the contractor is found in the list by its name.
        For Each objRow As DataRow In objContractors.GetContractors(0, 0).Tables(0).Rows
            ' If several rows share the name, the last one wins. If none does, ContractorId keeps
            ' its default and the estimate and the case get that value.
            If objRow("COMPANYNAME") = objContractor.CompanyName Then objContractor.ContractorId = objRow("CONTRACTORID")
        Next

        Dim objEstimate As New EC_CoEstimates
        With objEstimate
            .ContractorID = objContractor.ContractorId
            .DateReq = strToday
            .DateRec = ""
            .NewEstimate = "1"
        End With

        Dim objCase As New EC_Case
        With objCase
            .ApplIDN = objClient.ApplIDN
            .Status = "OP"
            .Reminder = "1"
            .OGRefSche = DateTime.Today.AddDays(-14).ToString("dd/MM/yyyy")
            .OGCContact = strToday
            .ContractorId = objContractor.ContractorId
            .CoEstimates = New EC_CoEstimates() {objEstimate}
            .AddedBy = "example"
            .ChangedBy = "example"
        End With
        If Not objCases.SaveCase(objCase, "W", strErrorMsg) Then Throw New ApplicationException(strErrorMsg)

        ' Relies on SaveCase having written the new CaseID into objCase. The case and its
        ' estimates are then reread instead of taken from the saved object.
        objCase = objCases.GetCaseByID(objCase.CaseID)
        Console.WriteLine("Case {0} for client {1} {2}, stage {3}", objCase.CaseID, objCase.ApplIDN, objClient.Surname, objCase.Stage)
        For Each objRead As EC_CoEstimates In objCase.CoEstimates
            Console.WriteLine("  Estimate from {0}, requested {1}", objRead.Name, objRead.DateReq)
        Next
        For Each objRow As DataRow In objCases.GetRemindersByCase(objCase.CaseID).Tables(0).Rows
            Console.WriteLine("  Reminder {0}: target {1:dd/MM/yyyy}, remind on {2:dd/MM/yyyy}, done {3}, due {4}", _
                              objRow("NAME"), objRow("TARGETDATE"), objRow("REMINDDATE"), objRow("DONE"), objRow("DUE"))
        Next

        Dim objPage As DataSet = objCases.GetCases(1, 10, "0")
        Console.WriteLine("First page of cases ({0} in all):", objPage.Tables(1).Rows(0)("TOTAL"))
        For Each objRow As DataRow In objPage.Tables(0).Rows
            ' Negative widths left-align, so Example (7 characters) is padded with 5 spaces to 12.
            ' Longer values are not cut.
            Console.WriteLine("  {0}  {1,-12} {2,-10} {3}  {4}", objRow("CASEID"), objRow("SURNAME"), objRow("NAME"), objRow("STATUS"), objRow("STAGE"))
        Next
    End Sub

End Module
