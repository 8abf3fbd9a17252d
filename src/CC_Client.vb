' Wraps a set of stored procedures that read and write client records. It covers lookup lists for
' form controls, paged and filtered client searches, reserving and releasing a generated applicant
' ID number, loading one client into an EC_Client, and inserting, updating or deleting that
' client. Every method reads the connection string from app settings on each call and holds no
' connection between calls. Dates live in EC_Client as day-first strings; the shared myDTFI parses
' them and strDateFormat formats them, so a client loaded here can be saved back unchanged. Write
' methods run inside a transaction and report failure through their Boolean result, while read
' methods let exceptions reach the caller.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration
Imports EC = CAMS_BL

Public Class CC_Client

    ''' <summary>
    ''' Parser settings shared by every DateTime.Parse call in the class; on a fresh instance only
    ''' the short date pattern is changed, by the constructor.
    ''' </summary>
    Dim myDTFI As New System.Globalization.DateTimeFormatInfo
    ''' <summary>
    ''' Used both to set the parse pattern and to format dates read in GetClientByID, so a date
    ''' shown to the user comes back in the form SaveClient and UpdateClient expect.
    ''' </summary>
    Dim strDateFormat As String = "dd/MM/yyyy"

    Public Sub New()
        ' Must run before any parse: a new DateTimeFormatInfo starts from invariant, month-first
        ' settings. With this pattern, "07/03" followed by a year reads as day 7 of month 3, not
        ' month 7.
        myDTFI.ShortDatePattern = strDateFormat
    End Sub

    ''' <summary>
    ''' One procedure call returns seven result sets, and the names below are given by position. If
    ''' the procedure returns them in a different order, each table carries the wrong name. If it
    ''' returns fewer than seven, indexing the missing table throws before anything is returned.
    ''' </summary>
    Public Function GetDataForControls() As DataSet
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_CLIENT_CONTROLSDATA"
        Dim ds As DataSet
        ds = SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, strSQL)
        ' Name tables
        ds.Tables(0).TableName = "ETHNICITY"
        ' Callers can bind each list by name, for example ds.Tables("RELIGION"), instead of by
        ' index.
        ds.Tables(1).TableName = "RELIGION"
        ds.Tables(2).TableName = "PROPERTYTYPE"
        ds.Tables(3).TableName = "TENURE"
        ds.Tables(4).TableName = "TITLE"
        ds.Tables(5).TableName = "MARITALSTATUS"
        ' The name "OT" is used as it stands; callers must ask for exactly this string.
        ds.Tables(6).TableName = "OT"
        Return ds
    End Function

    ''' <summary>
    ''' Sends page, page size and eighteen optional filters to the search procedure and returns its
    ''' result sets unchanged. Text filters pass through as given, empty strings included, so the
    ''' procedure alone decides what an empty filter means. Blank age and saving amount become 0,
    ''' and blank visit dates become database NULL.
    ''' </summary>
    Public Function GetClients(ByVal nPage As Integer, ByVal nRecordsPerPage As Integer, Optional ByVal strSurname As String = "", _
                                Optional ByVal strName As String = "", _
                                Optional ByVal strApplidn As String = "", _
                                Optional ByVal strAddress As String = "", _
                                Optional ByVal strPostcode As String = "", _
                                Optional ByVal strGender As String = "", _
                                Optional ByVal strReligion As String = "", _
                                Optional ByVal strOYThan As String = "", _
                                Optional ByVal strAge As String = "", _
                                Optional ByVal strIniVisited As String = "", _
                                Optional ByVal strFinalVisited As String = "", _
                                Optional ByVal strSavingMLThan As String = "", _
                                Optional ByVal strSavingAmount As String = "", _
                                Optional ByVal strWithpen As String = "", _
                                Optional ByVal strWithOccPen As String = "", _
                                Optional ByVal strWithIncSup As String = "", _
                                Optional ByVal strWithPenCredit As String = "", _
                                Optional ByVal strWithOthInc As String = "") As DataSet

        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_CLIENTS"
        ' Declares twenty slots, indices 0 to 19, and each one is filled below before the array is
        ' handed to SqlHelper.
        Dim arParams(19) As SqlParameter

        ' Paging values are sent as given. Which rows make up page nPage is decided inside the
        ' procedure, not here.
        arParams(0) = New SqlParameter("@PAGE", SqlDbType.Int)
        arParams(0).Value = nPage

        arParams(1) = New SqlParameter("@RECORDSPERPAGE", SqlDbType.Int)
        arParams(1).Value = nRecordsPerPage

        arParams(2) = New SqlParameter("@SURNAME", SqlDbType.VarChar, 100)
        arParams(2).Value = strSurname

        arParams(3) = New SqlParameter("@NAME", SqlDbType.VarChar, 50)
        arParams(3).Value = strName

        arParams(4) = New SqlParameter("@APPLIDN", SqlDbType.VarChar, 9)
        arParams(4).Value = strApplidn

        arParams(5) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
        arParams(5).Value = strAddress

        arParams(6) = New SqlParameter("@POSTCODE", SqlDbType.VarChar, 7)
        arParams(6).Value = strPostcode

        arParams(7) = New SqlParameter("@GENDER", SqlDbType.VarChar, 1)
        arParams(7).Value = strGender

        arParams(8) = New SqlParameter("@RELIGION", SqlDbType.VarChar, 3)
        arParams(8).Value = strReligion

        arParams(9) = New SqlParameter("@OYTHAN", SqlDbType.VarChar, 1)
        arParams(9).Value = strOYThan

        arParams(10) = New SqlParameter("@AGE", SqlDbType.Int)
        ' Only the emptiness test trims. Non-blank text such as "65" is parsed to 65, while text
        ' that is not a whole number makes Integer.Parse throw, and nothing here catches it.
        If strAge.Trim.Equals(String.Empty) Then
            arParams(10).Value = 0
        Else
            arParams(10).Value = Integer.Parse(strAge)
        End If

        arParams(11) = New SqlParameter("@DINIVISITED", SqlDbType.DateTime)
        ' A blank start date is sent as NULL rather than a default date, so the procedure can tell
        ' "no bound" apart from a real date.
        If strIniVisited.Trim.Equals(String.Empty) Then
            arParams(11).Value = DBNull.Value
        Else
            ' Parsed day-first through myDTFI, and text that does not parse throws to the caller.
            ' The end date below is handled the same way.
            arParams(11).Value = DateTime.Parse(strIniVisited, myDTFI)
        End If

        arParams(12) = New SqlParameter("@DFINALVISITED", SqlDbType.DateTime)
        If strFinalVisited.Trim.Equals(String.Empty) Then
            arParams(12).Value = DBNull.Value
        Else
            arParams(12).Value = DateTime.Parse(strFinalVisited, myDTFI)
        End If

        arParams(13) = New SqlParameter("@SAVINGMLTHAN", SqlDbType.VarChar, 1)
        arParams(13).Value = strSavingMLThan

        arParams(14) = New SqlParameter("@SAVINGAMOUNT", SqlDbType.Decimal)
        ' A blank amount is sent as 0, not NULL, so the procedure receives a number in every case.
        ' Non-blank text is parsed by Decimal.Parse with the current culture's number rules.
        If strSavingAmount.Trim.Equals(String.Empty) Then
            arParams(14).Value = 0
        Else
            arParams(14).Value = Decimal.Parse(strSavingAmount)
        End If

        arParams(15) = New SqlParameter("@WITHPEN", SqlDbType.VarChar, 1)
        arParams(15).Value = strWithpen

        arParams(16) = New SqlParameter("@WITHOCCPEN", SqlDbType.VarChar, 1)
        arParams(16).Value = strWithOccPen

        arParams(17) = New SqlParameter("@WITHINCSUP", SqlDbType.VarChar, 1)
        arParams(17).Value = strWithIncSup

        arParams(18) = New SqlParameter("@WITHPENCREDIT", SqlDbType.VarChar, 1)
        arParams(18).Value = strWithPenCredit

        arParams(19) = New SqlParameter("@WITHOTHINC", SqlDbType.VarChar, 1)
        arParams(19).Value = strWithOthInc

        ' Executed with the connection-string overload, so the helper manages opening and closing
        ' its own connection.
        Dim ds As DataSet = SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, strSQL, arParams)

        Return ds
    End Function

    ''' <summary>
    ''' Asks the database for a new applicant ID number through an output parameter and returns it
    ''' as a string of at most nine characters.
    ''' </summary>
    Public Function GetGeneratedClientID() As String
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_APPLICANTIDNUMBER"
        Dim arParams(0) As SqlParameter
        arParams(0) = New SqlParameter("@NEWID", SqlDbType.Char, 9)
        ' Marked as output so the procedure can write into it; its Value is only read after
        ' ExecuteNonQuery returns.
        arParams(0).Direction = ParameterDirection.Output
        SqlHelper.ExecuteNonQuery(strConn, CommandType.StoredProcedure, strSQL, arParams)
        ' If the procedure leaves the output as NULL, the value is DBNull and CStr throws instead
        ' of returning an empty string.
        Return CStr(arParams(0).Value)
    End Function

    ''' <summary>
    ''' Removes a previously generated applicant ID number inside a transaction. Returns True after
    ''' a successful commit and False if the procedure call throws; the exception itself is
    ''' discarded.
    ''' </summary>
    Public Function DeleteGeneratedClientID(ByVal prmClientID As String) As Boolean
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_SET_DELETE_APPLICANTIDNUMBER"
        Dim arParams(0) As SqlParameter
        Dim bReturn As Boolean = False
        arParams(0) = New SqlParameter("@CLIENTID", SqlDbType.VarChar, 9)
        arParams(0).Value = prmClientID

        ' Opening the connection and starting the transaction happen before the Try, so a failure
        ' there throws to the caller instead of returning False.
        Dim objConn As SqlConnection = New SqlConnection(strConn)
        objConn.Open()
        Dim objTrans As SqlTransaction = objConn.BeginTransaction

        Try
            ' The transaction overload runs the command on objTrans's connection, which is why the
            ' connection is opened here rather than inside the helper.
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.StoredProcedure, strSQL, arParams)
            objTrans.Commit()
            bReturn = True
        Catch ex As Exception
            ' Undoes anything the procedure did before it failed, so a half-finished delete is
            ' never committed.
            objTrans.Rollback()
            bReturn = False
        Finally
            ' Runs after both commit and rollback, so the connection is closed on every path that
            ' reaches the Try.
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Fills a new EC_Client from the rows the procedure returns. Each NULL column becomes an empty
    ''' string, and both dates become day-first text. With no row the untouched new object is
    ''' returned; with several rows each row overwrites the last, so the final row wins.
    ''' </summary>
    Public Function GetClientByID(ByVal strClientID As String) As EC_Client
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_CLIENTBYID"
        Dim arParams(0) As SqlParameter
        Dim dr As SqlDataReader
        Dim objClient As New EC_Client

        Try
            arParams(0) = New SqlParameter("@APPLIDN", SqlDbType.Char, 9)
            arParams(0).Value = strClientID

            ' dr is assigned only if this call succeeds, which is what the check in the Finally
            ' block relies on.
            dr = SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, strSQL, arParams)
            With objClient
                Do While dr.Read
                    ' IIf returns Object and evaluates both branches, which is harmless here
                    ' because both are plain reads. The value is then converted to the property's
                    ' type, so numeric columns such as AGEPROPERTY or SAVINGAMOUNT arrive as their
                    ' text form.
                    .ApplIDN = IIf(dr.Item("APPLIDN") Is DBNull.Value, String.Empty, dr.Item("APPLIDN"))
                    .Address = IIf(dr.Item("ADDRESS") Is DBNull.Value, String.Empty, dr.Item("ADDRESS"))
                    .AgeProperty = IIf(dr.Item("AGEPROPERTY") Is DBNull.Value, String.Empty, dr.Item("AGEPROPERTY"))
                    ' Dates are not passed through IIf because they need formatting: a stored
                    ' DateTime becomes strDateFormat text, the same pattern myDTFI parses on save.
                    If dr.Item("APPLDOB") Is DBNull.Value Then
                        .ApplDOB = String.Empty
                    Else
                        .ApplDOB = Convert.ToDateTime(dr.Item("APPLDOB")).ToString(strDateFormat)
                    End If
                    .Comments = IIf(dr.Item("COMMENTS") Is DBNull.Value, String.Empty, dr.Item("COMMENTS"))
                    .ContactName1 = IIf(dr.Item("CONTACTNAME1") Is DBNull.Value, String.Empty, dr.Item("CONTACTNAME1"))
                    .ContactName2 = IIf(dr.Item("CONTACTNAME2") Is DBNull.Value, String.Empty, dr.Item("CONTACTNAME2"))
                    .ContactName3 = IIf(dr.Item("CONTACTNAME3") Is DBNull.Value, String.Empty, dr.Item("CONTACTNAME3"))
                    .DeedOrganized = IIf(dr.Item("DEEDORGANIZED") Is DBNull.Value, String.Empty, dr.Item("DEEDORGANIZED"))
                    .Email = IIf(dr.Item("EMAIL") Is DBNull.Value, String.Empty, dr.Item("EMAIL"))
                    .Ethnicity = IIf(dr.Item("ETHNICITY") Is DBNull.Value, String.Empty, dr.Item("ETHNICITY"))
                    .Gender = IIf(dr.Item("GENDER") Is DBNull.Value, String.Empty, dr.Item("GENDER"))
                    .IncomeSupport = IIf(dr.Item("INCOMESUPPORT") Is DBNull.Value, String.Empty, dr.Item("INCOMESUPPORT"))
                    .LandConsent = IIf(dr.Item("LANDCONSENT") Is DBNull.Value, String.Empty, dr.Item("LANDCONSENT"))
                    .LoftInsulation = IIf(dr.Item("LOFTINSULATION") Is DBNull.Value, String.Empty, dr.Item("LOFTINSULATION"))
                    .MaritalStatus = IIf(dr.Item("MARITALSTATUS") Is DBNull.Value, String.Empty, dr.Item("MARITALSTATUS"))
                    .Mobile = IIf(dr.Item("MOBILE") Is DBNull.Value, String.Empty, dr.Item("MOBILE"))
                    .MortConsent = IIf(dr.Item("MORTCONSENT") Is DBNull.Value, String.Empty, dr.Item("MORTCONSENT"))
                    .Mortgage = IIf(dr.Item("MORTGAGE") Is DBNull.Value, String.Empty, dr.Item("MORTGAGE"))
                    .Name = IIf(dr.Item("NAME") Is DBNull.Value, String.Empty, dr.Item("NAME"))
                    .NameDeed = IIf(dr.Item("NAMEDEED") Is DBNull.Value, String.Empty, dr.Item("NAMEDEED"))
                    .OccupPension = IIf(dr.Item("OCCUPPENSION") Is DBNull.Value, String.Empty, dr.Item("OCCUPPENSION"))
                    .OtherIncome = IIf(dr.Item("OTHERINCOME") Is DBNull.Value, String.Empty, dr.Item("OTHERINCOME"))
                    .OtherOccupants = IIf(dr.Item("OTHEROCCUPANTS") Is DBNull.Value, String.Empty, dr.Item("OTHEROCCUPANTS"))
                    ' The partner's date of birth follows the same NULL and formatting rule as the
                    ' applicant's.
                    If dr.Item("PARTDOB") Is DBNull.Value Then
                        .PartDOB = String.Empty
                    Else
                        .PartDOB = Convert.ToDateTime(dr.Item("PARTDOB")).ToString(strDateFormat)
                    End If
                    .PartIDN = IIf(dr.Item("PARTIDN") Is DBNull.Value, String.Empty, dr.Item("PARTIDN"))
                    .Pension = IIf(dr.Item("PENSION") Is DBNull.Value, String.Empty, dr.Item("PENSION"))
                    .PensionCredit = IIf(dr.Item("PENSIONCREDIT") Is DBNull.Value, String.Empty, dr.Item("PENSIONCREDIT"))
                    .Postcode = IIf(dr.Item("POSTCODE") Is DBNull.Value, String.Empty, dr.Item("POSTCODE"))
                    .ProfessionalID = IIf(dr.Item("PROFESSIONALID") Is DBNull.Value, String.Empty, dr.Item("PROFESSIONALID"))
                    .PropertyType = IIf(dr.Item("PROPERTYTYPE") Is DBNull.Value, String.Empty, dr.Item("PROPERTYTYPE"))
                    .ProveTitle = IIf(dr.Item("PROVETITLE") Is DBNull.Value, String.Empty, dr.Item("PROVETITLE"))
                    .Religion = IIf(dr.Item("RELIGION") Is DBNull.Value, String.Empty, dr.Item("RELIGION"))
                    .SavingAmount = IIf(dr.Item("SAVINGAMOUNT") Is DBNull.Value, String.Empty, dr.Item("SAVINGAMOUNT"))
                    .Savings = IIf(dr.Item("SAVINGS") Is DBNull.Value, String.Empty, dr.Item("SAVINGS"))
                    .Surname = IIf(dr.Item("SURNAME") Is DBNull.Value, String.Empty, dr.Item("SURNAME"))
                    .Telephone = IIf(dr.Item("TELEPHONE") Is DBNull.Value, String.Empty, dr.Item("TELEPHONE"))
                    .TenancyAgree = IIf(dr.Item("TENANCYAGREE") Is DBNull.Value, String.Empty, dr.Item("TENANCYAGREE"))
                    .Tenure = IIf(dr.Item("TENURE") Is DBNull.Value, String.Empty, dr.Item("TENURE"))
                    .Title = IIf(dr.Item("TITLE") Is DBNull.Value, String.Empty, dr.Item("TITLE"))
                    .WhereHeld = IIf(dr.Item("WHEREHELD") Is DBNull.Value, String.Empty, dr.Item("WHEREHELD"))
                    .AddedBy = IIf(dr.Item("ADDEDBY") Is DBNull.Value, String.Empty, dr.Item("ADDEDBY"))
                    .ChangedBy = IIf(dr.Item("CHANGEDBY") Is DBNull.Value, String.Empty, dr.Item("CHANGEDBY"))
                Loop
            End With

        Catch ex As Exception

            ' Any failure, whether in the query or in reading a column such as a missing name,
            ' goes to the caller after the Finally block has run.
            Throw ex

        Finally
            ' The reader is Nothing when ExecuteReader itself threw. Without this check, Close
            ' would raise a second exception that hides the first.
            If Not dr Is Nothing Then
                dr.Close()
            End If

        End Try

        ' Callers cannot tell "not found" from a found client by the return alone. They must
        ' inspect the fields, for example an empty ApplIDN.
        Return objClient
    End Function

    ''' <summary>
    ''' Inserts prmClient through one procedure call with forty-three named parameters inside a
    ''' transaction. Returns True on commit; on failure it rolls back, returns False and writes the
    ''' exception text into strErrorMsg. Every property read below must be non-Nothing, because
    ''' Equals and Trim are called on several of them directly.
    ''' </summary>
    Public Function SaveClient(ByVal prmClient As EC_Client, Optional ByRef strErrorMsg As String = "") As Boolean
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_SET_INSERT_CLIENT"
        ' Indices 0 to 42 give forty-three slots. Parameters are matched to the procedure by name,
        ' so a slot's position only has to be unique.
        Dim arParams(42) As SqlParameter
        Dim bReturn As Boolean = False

        With prmClient
            arParams(0) = New SqlParameter("@APPLIDN", SqlDbType.Char, 9)
            arParams(0).Value = .ApplIDN

            arParams(1) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            arParams(1).Value = .Address

            arParams(2) = New SqlParameter("@AGEPROPERTY", SqlDbType.Int)
            ' A blank age is sent as NULL; other text goes through Convert.ToInt32. Unlike the
            ' date checks, this test does not trim, so "  " is not blank and fails to convert.
            If .AgeProperty.Equals(String.Empty) Then
                arParams(2).Value = DBNull.Value
            Else
                ' Conversion errors here, and in every other parse in this block, happen before
                ' the Try. They throw to the caller instead of producing False and a message.
                arParams(2).Value = Convert.ToInt32(.AgeProperty)
            End If

            arParams(3) = New SqlParameter("@APPLDOB", SqlDbType.DateTime)
            ' The day-first string produced by GetClientByID parses back to the same date here,
            ' keeping load and save in step.
            If .ApplDOB.Trim.Equals(String.Empty) Then
                arParams(3).Value = DBNull.Value
            Else
                arParams(3).Value = DateTime.Parse(.ApplDOB, myDTFI)
            End If

            arParams(4) = New SqlParameter("@COMMENTS", SqlDbType.Text)
            ' Blank or whitespace-only comments are stored as NULL rather than as an empty text
            ' value.
            If .Comments.Trim.Equals(String.Empty) Then
                arParams(4).Value = DBNull.Value
            Else
                arParams(4).Value = .Comments
            End If

            arParams(5) = New SqlParameter("@CONTACTNAME1", SqlDbType.VarChar, 60)
            ' Plain text fields are sent as given, so an empty string is stored as empty, not
            ' NULL.
            arParams(5).Value = .ContactName1

            arParams(6) = New SqlParameter("@CONTACTNAME2", SqlDbType.VarChar, 60)
            arParams(6).Value = .ContactName2

            arParams(7) = New SqlParameter("@CONTACTNAME3", SqlDbType.VarChar, 60)
            arParams(7).Value = .ContactName3

            arParams(8) = New SqlParameter("@DEEDORGANIZED", SqlDbType.Char, 1)
            arParams(8).Value = .DeedOrganized

            arParams(9) = New SqlParameter("@EMAIL", SqlDbType.VarChar, 50)
            arParams(9).Value = .Email

            arParams(10) = New SqlParameter("@ETHNICITY", SqlDbType.Char, 2)
            arParams(10).Value = .Ethnicity

            arParams(11) = New SqlParameter("@GENDER", SqlDbType.Char, 1)
            arParams(11).Value = .Gender

            arParams(12) = New SqlParameter("@INCOMESUPPORT", SqlDbType.Char, 1)
            arParams(12).Value = .IncomeSupport

            arParams(13) = New SqlParameter("@LANDCONSENT", SqlDbType.Char, 1)
            arParams(13).Value = .LandConsent

            arParams(14) = New SqlParameter("@LOFTINSULATION", SqlDbType.Char, 1)
            arParams(14).Value = .LoftInsulation

            arParams(15) = New SqlParameter("@MARITALSTATUS", SqlDbType.Char, 2)
            arParams(15).Value = .MaritalStatus

            arParams(16) = New SqlParameter("@MOBILE", SqlDbType.VarChar, 12)
            arParams(16).Value = .Mobile

            arParams(17) = New SqlParameter("@MORTCONSENT", SqlDbType.Char, 1)
            arParams(17).Value = .MortConsent

            arParams(18) = New SqlParameter("@MORTGAGE", SqlDbType.Char, 1)
            arParams(18).Value = .Mortgage

            arParams(19) = New SqlParameter("@NAME", SqlDbType.VarChar, 50)
            arParams(19).Value = .Name

            arParams(20) = New SqlParameter("@NAMEDEED", SqlDbType.VarChar, 80)
            arParams(20).Value = .NameDeed

            arParams(21) = New SqlParameter("@OCCUPPENSION", SqlDbType.Char, 1)
            arParams(21).Value = .OccupPension

            arParams(22) = New SqlParameter("@OTHERINCOME", SqlDbType.Char, 1)
            arParams(22).Value = .OtherIncome

            arParams(23) = New SqlParameter("@OTHEROCCUPANTS", SqlDbType.Char, 1)
            arParams(23).Value = .OtherOccupants

            arParams(24) = New SqlParameter("@PARTDOB", SqlDbType.DateTime)
            If .PartDOB.Trim.Equals(String.Empty) Then
                arParams(24).Value = DBNull.Value
            Else
                arParams(24).Value = DateTime.Parse(.PartDOB, myDTFI)
            End If

            arParams(25) = New SqlParameter("@PARTIDN", SqlDbType.Char, 9)
            arParams(25).Value = .PartIDN

            arParams(26) = New SqlParameter("@PENSION", SqlDbType.Char, 1)
            arParams(26).Value = .Pension

            arParams(27) = New SqlParameter("@PENSIONCREDIT", SqlDbType.Char, 1)
            arParams(27).Value = .PensionCredit

            arParams(28) = New SqlParameter("@POSTCODE", SqlDbType.Char, 7)
            arParams(28).Value = .Postcode

            arParams(29) = New SqlParameter("@PROFESSIONALID", SqlDbType.Int)
            ' Same blank-to-NULL rule as the age field, with the same untrimmed check.
            If .ProfessionalID.Equals(String.Empty) Then
                arParams(29).Value = DBNull.Value
            Else
                arParams(29).Value = Convert.ToInt32(.ProfessionalID)
            End If

            arParams(30) = New SqlParameter("@PROPERTYTYPE", SqlDbType.Char, 2)
            arParams(30).Value = .PropertyType

            arParams(31) = New SqlParameter("@PROVETITLE", SqlDbType.Char, 1)
            arParams(31).Value = .ProveTitle

            arParams(32) = New SqlParameter("@RELIGION", SqlDbType.Char, 2)
            arParams(32).Value = .Religion

            arParams(33) = New SqlParameter("@SAVINGAMOUNT", SqlDbType.Decimal)
            ' A blank saving amount is NULL here, whereas GetClients sends 0 for a blank amount.
            If .SavingAmount.Equals(String.Empty) Then
                arParams(33).Value = DBNull.Value
            Else
                arParams(33).Value = Convert.ToDecimal(.SavingAmount)
            End If

            arParams(34) = New SqlParameter("@SAVINGS", SqlDbType.Char, 1)
            arParams(34).Value = .Savings

            arParams(35) = New SqlParameter("@SURNAME", SqlDbType.VarChar, 100)
            arParams(35).Value = .Surname

            arParams(36) = New SqlParameter("@TELEPHONE", SqlDbType.VarChar, 12)
            arParams(36).Value = .Telephone

            arParams(37) = New SqlParameter("@TENANCYAGREE", SqlDbType.Char, 1)
            arParams(37).Value = .TenancyAgree

            arParams(38) = New SqlParameter("@TENURE", SqlDbType.Char, 2)
            arParams(38).Value = .Tenure

            arParams(39) = New SqlParameter("@TITLE", SqlDbType.Char, 2)
            arParams(39).Value = .Title

            arParams(40) = New SqlParameter("@WHEREHELD", SqlDbType.VarChar, 100)
            arParams(40).Value = .WhereHeld

            ' Both audit names are sent on insert, exactly as the caller set them.
            arParams(41) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
            arParams(41).Value = .AddedBy

            arParams(42) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            arParams(42).Value = .ChangedBy
        End With

        ' A new connection per call; the transaction below is tied to it and must be committed or
        ' rolled back before it closes.
        Dim objConn As SqlConnection = New SqlConnection(strConn)
        objConn.Open()
        Dim objTrans As SqlTransaction = objConn.BeginTransaction

        Try
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.StoredProcedure, strSQL, arParams)
            objTrans.Commit()
            bReturn = True

        Catch ex As Exception

            ' Rolling back first means a failed insert leaves no partial row behind before the
            ' error is reported.
            objTrans.Rollback()
            bReturn = False
            ' Only written on failure; on success the caller's variable keeps whatever it held
            ' before.
            strErrorMsg = ex.Message()

        Finally
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
        End Try

        Return (bReturn)
    End Function

    ''' <summary>
    ''' Updates the client identified by prmOldAppIDN using the values in prmClient. Sending both
    ''' the old and the new ApplIDN lets the procedure find the row even when the ID itself is being
    ''' changed. Field conversions and error reporting follow SaveClient, with one more parameter.
    ''' </summary>
    Public Function UpdateClient(ByVal prmOldAppIDN As String, ByVal prmClient As EC_Client, Optional ByRef strErrorMsg As String = "") As Boolean
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_SET_UPDATE_CLIENT"
        ' Indices 0 to 43 give forty-four slots: SaveClient's forty-three plus @OLDAPPLIDN.
        Dim arParams(43) As SqlParameter
        Dim bReturn As Boolean = False

        With prmClient
            arParams(0) = New SqlParameter("@OLDAPPLIDN", SqlDbType.Char, 9)
            ' Taken from the separate argument, not from prmClient. Passing the same value as
            ' .ApplIDN means the ID is left unchanged.
            arParams(0).Value = prmOldAppIDN

            arParams(1) = New SqlParameter("@APPLIDN", SqlDbType.Char, 9)
            arParams(1).Value = .ApplIDN

            arParams(2) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            arParams(2).Value = .Address

            arParams(3) = New SqlParameter("@AGEPROPERTY", SqlDbType.Int)
            If .AgeProperty.Equals(String.Empty) Then
                arParams(3).Value = DBNull.Value
            Else
                arParams(3).Value = Convert.ToInt32(.AgeProperty)
            End If

            arParams(4) = New SqlParameter("@APPLDOB", SqlDbType.DateTime)
            If .ApplDOB.Trim.Equals(String.Empty) Then
                arParams(4).Value = DBNull.Value
            Else
                arParams(4).Value = DateTime.Parse(.ApplDOB, myDTFI)
            End If

            arParams(5) = New SqlParameter("@COMMENTS", SqlDbType.Text)
            If .Comments.Trim.Equals(String.Empty) Then
                arParams(5).Value = DBNull.Value
            Else
                arParams(5).Value = .Comments
            End If

            arParams(6) = New SqlParameter("@CONTACTNAME1", SqlDbType.VarChar, 60)
            arParams(6).Value = .ContactName1

            arParams(7) = New SqlParameter("@CONTACTNAME2", SqlDbType.VarChar, 60)
            arParams(7).Value = .ContactName2

            arParams(8) = New SqlParameter("@CONTACTNAME3", SqlDbType.VarChar, 60)
            arParams(8).Value = .ContactName3

            arParams(9) = New SqlParameter("@DEEDORGANIZED", SqlDbType.Char, 1)
            arParams(9).Value = .DeedOrganized

            arParams(10) = New SqlParameter("@EMAIL", SqlDbType.VarChar, 50)
            arParams(10).Value = .Email

            arParams(11) = New SqlParameter("@ETHNICITY", SqlDbType.Char, 2)
            arParams(11).Value = .Ethnicity

            arParams(12) = New SqlParameter("@GENDER", SqlDbType.Char, 1)
            arParams(12).Value = .Gender

            arParams(13) = New SqlParameter("@INCOMESUPPORT", SqlDbType.Char, 1)
            arParams(13).Value = .IncomeSupport

            arParams(14) = New SqlParameter("@LANDCONSENT", SqlDbType.Char, 1)
            arParams(14).Value = .LandConsent

            arParams(15) = New SqlParameter("@LOFTINSULATION", SqlDbType.Char, 1)
            arParams(15).Value = .LoftInsulation

            arParams(16) = New SqlParameter("@MARITALSTATUS", SqlDbType.Char, 2)
            arParams(16).Value = .MaritalStatus

            arParams(17) = New SqlParameter("@MOBILE", SqlDbType.VarChar, 12)
            arParams(17).Value = .Mobile

            arParams(18) = New SqlParameter("@MORTCONSENT", SqlDbType.Char, 1)
            arParams(18).Value = .MortConsent

            arParams(19) = New SqlParameter("@MORTGAGE", SqlDbType.Char, 1)
            arParams(19).Value = .Mortgage

            arParams(20) = New SqlParameter("@NAME", SqlDbType.VarChar, 50)
            arParams(20).Value = .Name

            arParams(21) = New SqlParameter("@NAMEDEED", SqlDbType.VarChar, 80)
            arParams(21).Value = .NameDeed

            arParams(22) = New SqlParameter("@OCCUPPENSION", SqlDbType.Char, 1)
            arParams(22).Value = .OccupPension

            arParams(23) = New SqlParameter("@OTHERINCOME", SqlDbType.Char, 1)
            arParams(23).Value = .OtherIncome

            arParams(24) = New SqlParameter("@OTHEROCCUPANTS", SqlDbType.Char, 1)
            arParams(24).Value = .OtherOccupants

            arParams(25) = New SqlParameter("@PARTDOB", SqlDbType.DateTime)
            If .PartDOB.Trim.Equals(String.Empty) Then
                arParams(25).Value = DBNull.Value
            Else
                arParams(25).Value = DateTime.Parse(.PartDOB, myDTFI)
            End If

            arParams(26) = New SqlParameter("@PARTIDN", SqlDbType.Char, 9)
            arParams(26).Value = .PartIDN

            arParams(27) = New SqlParameter("@PENSION", SqlDbType.Char, 1)
            arParams(27).Value = .Pension

            arParams(28) = New SqlParameter("@PENSIONCREDIT", SqlDbType.Char, 1)
            arParams(28).Value = .PensionCredit

            arParams(29) = New SqlParameter("@POSTCODE", SqlDbType.Char, 7)
            arParams(29).Value = .Postcode

            arParams(30) = New SqlParameter("@PROFESSIONALID", SqlDbType.Int)
            If .ProfessionalID.Equals(String.Empty) Then
                arParams(30).Value = DBNull.Value
            Else
                arParams(30).Value = Convert.ToInt32(.ProfessionalID)
            End If

            arParams(31) = New SqlParameter("@PROPERTYTYPE", SqlDbType.Char, 2)
            arParams(31).Value = .PropertyType

            arParams(32) = New SqlParameter("@PROVETITLE", SqlDbType.Char, 1)
            arParams(32).Value = .ProveTitle

            arParams(33) = New SqlParameter("@RELIGION", SqlDbType.Char, 2)
            arParams(33).Value = .Religion

            arParams(34) = New SqlParameter("@SAVINGAMOUNT", SqlDbType.Decimal)
            If .SavingAmount.Equals(String.Empty) Then
                arParams(34).Value = DBNull.Value
            Else
                arParams(34).Value = Convert.ToDecimal(.SavingAmount)
            End If

            arParams(35) = New SqlParameter("@SAVINGS", SqlDbType.Char, 1)
            arParams(35).Value = .Savings

            arParams(36) = New SqlParameter("@SURNAME", SqlDbType.VarChar, 100)
            arParams(36).Value = .Surname

            arParams(37) = New SqlParameter("@TELEPHONE", SqlDbType.VarChar, 12)
            arParams(37).Value = .Telephone

            arParams(38) = New SqlParameter("@TENANCYAGREE", SqlDbType.Char, 1)
            arParams(38).Value = .TenancyAgree

            arParams(39) = New SqlParameter("@TENURE", SqlDbType.Char, 2)
            arParams(39).Value = .Tenure

            arParams(40) = New SqlParameter("@TITLE", SqlDbType.Char, 2)
            arParams(40).Value = .Title

            arParams(41) = New SqlParameter("@WHEREHELD", SqlDbType.VarChar, 100)
            arParams(41).Value = .WhereHeld

            arParams(42) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            arParams(42).Value = .ChangedBy

            ' ADDEDBY is sent on update as well. The procedure decides whether it overwrites the
            ' stored value.
            arParams(43) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
            arParams(43).Value = .AddedBy

        End With
        Dim objConn As SqlConnection = New SqlConnection(strConn)
        objConn.Open()
        Dim objTrans As SqlTransaction = objConn.BeginTransaction

        Try
            ' Same transaction pattern as SaveClient: the update and any work the procedure does
            ' commit together or not at all.
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.StoredProcedure, strSQL, arParams)
            objTrans.Commit()
            bReturn = True

        Catch ex As Exception

            objTrans.Rollback()
            bReturn = False
            ' Failure text is reported the same way as in SaveClient, and the variable is left as
            ' it was on success.
            strErrorMsg = ex.Message

        Finally
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If

        End Try

        Return (bReturn)
    End Function

    ''' <summary>
    ''' Deletes a client by ApplIDN inside a transaction and passes ChangedBy, so the procedure
    ''' receives who made the change. Only those two properties of prmClient are read. Returns True
    ''' on commit; on failure it rolls back, returns False and sets strErrorMsg.
    ''' </summary>
    Public Function DeleteClient(ByVal prmClient As EC_Client, Optional ByRef strErrorMsg As String = "") As Boolean
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_SET_DELETE_CLIENT"
        Dim arParams(1) As SqlParameter
        Dim bReturn As Boolean = False

        With prmClient
            arParams(0) = New SqlParameter("@APPLIDN", SqlDbType.Char, 9)
            ' A value longer than nine characters does not fit the declared Char size, so the key
            ' must already be a nine-character applicant ID.
            arParams(0).Value = .ApplIDN

            arParams(1) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            arParams(1).Value = .ChangedBy
        End With

        ' Opening the connection and starting the transaction are outside the Try, as in the other
        ' write methods, so those failures throw rather than return False.
        Dim objConn As SqlConnection = New SqlConnection(strConn)
        objConn.Open()
        Dim objTrans As SqlTransaction = objConn.BeginTransaction

        Try
            SqlHelper.ExecuteNonQuery(objTrans, CommandType.StoredProcedure, strSQL, arParams)
            objTrans.Commit()
            bReturn = True

        Catch ex As Exception

            ' After rollback the client row stays as it was, and the caller learns why from
            ' strErrorMsg.
            objTrans.Rollback()
            bReturn = False
            strErrorMsg = ex.Message

        Finally
            ' Closing here also happens after rollback, so a failed delete does not leave its
            ' connection open.
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
        End Try

        Return (bReturn)
    End Function

End Class
