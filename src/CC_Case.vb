Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Globalization

''' <summary>
''' Data access for grant cases. Each public write runs in one transaction on its own connection.
''' Dates travel as dd/MM/yyyy strings, and an empty string stands for a NULL column in both
''' directions.
''' </summary>
Public Class CC_Case
    ''' <summary>
    ''' Every date string that crosses this class is day-first, dd/MM/yyyy. DateTime.Parse with this
    ''' format info reads "01/02" as day 1 of month 2, and all dates read back are written out in
    ''' the same pattern.
    ''' </summary>
    Dim myDTFI As New DateTimeFormatInfo()
    ''' <summary>
    ''' The same string drives both directions: the constructor installs it as the parse pattern,
    ''' and every date read from the database is formatted with it. Uppercase MM means month and
    ''' lowercase mm would mean minutes, so changing the case of one letter changes what every date
    ''' means. If the pattern is ever changed, the text that GetCaseByID and the target functions
    ''' produce must still parse in SaveCase and UpdateCase, or a case that was loaded can no longer
    ''' be saved.
    ''' </summary>
    Dim strDateFormat As String = "dd/MM/yyyy"
    ''' <summary>
    ''' Status codes compared in SaveCase and UpdateCase to decide whether reminder dates are
    ''' recalculated.
    ''' </summary>
    Const STATUS_CANCELLED As String = "CA"
    ''' <summary>
    ''' Only SaveCase tests both codes, while UpdateCase tests only STATUS_CANCELLED. The comparison
    ''' is made against prmCase.Status exactly as held, with no trimming applied first.
    ''' </summary>
    Const STATUS_CLOSED As String = "CL"

    ''' <summary>
    ''' Each instance builds its own DateTimeFormatInfo, so no format state is shared between
    ''' instances. New DateTimeFormatInfo() starts from invariant-culture settings, whose date
    ''' separator is a slash. DateTime.Parse does not demand an exact match: the pattern decides how
    ''' an ambiguous all-numeric date is read, but other recognisable layouts may still be accepted.
    ''' </summary>
    Public Sub New()
        ' Sets the day-first pattern once per instance, so every Parse call below with myDTFI uses
        ' it.
        myDTFI.ShortDatePattern = strDateFormat
    End Sub


#Region " CL_GET_TARGET_FORMULAS "
    ''' <summary>
    ''' Asks the database for the application target date. Empty inputs are sent as NULL. Arguments
    ''' must not be Nothing, since Trim is called on each. A date that cannot be parsed throws
    ''' before the Try. Any database error, like a NULL result, comes back as an empty string, so an
    ''' empty return does not tell the two apart.
    ''' </summary>
    Public Function GetApplicationTarget(ByVal strDVisit As String, ByVal strDAmdSch As String, ByVal strGT As String, ByVal strGTSim As String) As String
        ' The connection string is read from application settings on every call and is not cached.
        ' If the key is absent the value is Nothing, and the failure this causes happens inside
        ' the Try below, so it is reported like any other database error: as an empty string.
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSP As String = "SP_CAMS_GET_APPLICATION_TARGET"
        ' The bound 4 gives five slots: four inputs and the output at index 4.
        Dim myParams(4) As SqlParameter
        ' Starts empty so that every path that does not set it, the Catch included, returns the
        ' empty string that callers read as "no target".
        Dim strTarget As String = String.Empty

        ' SqlClient binds stored procedure parameters by name, so each name here must match the
        ' procedure's parameter exactly. The slot number only decides where this code later reads
        ' the output.
        myParams(0) = New SqlParameter("@dVisit", SqlDbType.DateTime)
        ' Trim is used only for the emptiness test. A string of spaces counts as empty and becomes
        ' NULL, while a non-empty value goes to DateTime.Parse untrimmed, and Parse accepts
        ' surrounding white space. Text that Parse cannot read throws FormatException here,
        ' outside the Try, so unlike a database failure it reaches the caller instead of becoming
        ' an empty string.
        If strDVisit.Trim.Equals(String.Empty) Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = DateTime.Parse(strDVisit, myDTFI)
        End If

        myParams(1) = New SqlParameter("@dAmdSchedule", SqlDbType.DateTime)
        If strDAmdSch.Trim.Equals(String.Empty) Then
            myParams(1).Value = DBNull.Value
        Else
            myParams(1).Value = DateTime.Parse(strDAmdSch, myDTFI)
        End If

        ' VarChar with Size 3 means SqlClient transmits at most three characters, so a longer
        ' grant type such as ABCD is sent as ABC and is not rejected. The untrimmed string is what
        ' gets sent, so any padding spaces count toward the three characters.
        myParams(2) = New SqlParameter("@GrantType", SqlDbType.VarChar, 3)
        If strGT.Trim.Equals(String.Empty) Then
            myParams(2).Value = DBNull.Value
        Else
            myParams(2).Value = strGT
        End If

        ' The second grant type follows the same rules as @GrantType. Spaces only become NULL, and
        ' anything else is sent untrimmed and cut to three characters.
        myParams(3) = New SqlParameter("@SGrantType", SqlDbType.VarChar, 3)
        If strGTSim.Trim.Equals(String.Empty) Then
            myParams(3).Value = DBNull.Value
        Else
            myParams(3).Value = strGTSim
        End If

        myParams(4) = New SqlParameter("@Appl_Target", SqlDbType.DateTime)
        ' The output is read only after ExecuteNonQuery, since SqlClient fills it only when the
        ' call returns.
        myParams(4).Direction = ParameterDirection.Output

        Try
            ' This SqlHelper overload takes the connection string. It opens its own connection,
            ' runs the procedure outside any transaction and releases the connection before
            ' returning. The output parameter keeps its value after that.
            SqlHelper.ExecuteNonQuery(strConect, CommandType.StoredProcedure, strSP, myParams)
            ' When the procedure produces no target, the value arrives as DBNull and is mapped to
            ' the same empty string used for failures.
            If myParams(4).Value Is DBNull.Value Then
                strTarget = String.Empty
            Else
                ' The returned target date is reduced to dd/MM/yyyy text, so the caller can feed
                ' it straight back into these methods.
                strTarget = Convert.ToDateTime(myParams(4).Value).ToString(strDateFormat)
            End If
        Catch ex As Exception
            ' Every exception from the call ends here, whether the procedure is absent or the
            ' server cannot be reached. Nothing is logged or rethrown.
            strTarget = String.Empty
        End Try
        Return strTarget
    End Function

    ''' <summary>
    ''' Same contract as GetApplicationTarget: empty means NULL, parse errors throw, and a NULL
    ''' result or database failure gives an empty string.
    ''' </summary>
    Public Function GetCompTarget(ByVal strDApproved As String, ByVal strGT As String, ByVal strGTSim As String) As String
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSP As String = "SP_CAMS_GET_COMP_TARGET"
        ' Same shape as GetApplicationTarget with one input fewer: three inputs at indexes 0 to 2
        ' and the @COMP_Target output at index 3, which is why the bound is 3.
        Dim myParams(3) As SqlParameter
        Dim strTarget As String = String.Empty

        ' An approval date of spaces only becomes NULL. Any other text is parsed day-first, and a
        ' parse failure throws before the Try is entered.
        myParams(0) = New SqlParameter("@dApproved", SqlDbType.DateTime)
        If strDApproved.Trim.Equals(String.Empty) Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = DateTime.Parse(strDApproved, myDTFI)
        End If

        myParams(1) = New SqlParameter("@GrantType", SqlDbType.VarChar, 3)
        If strGT.Trim.Equals(String.Empty) Then
            myParams(1).Value = DBNull.Value
        Else
            myParams(1).Value = strGT
        End If

        myParams(2) = New SqlParameter("@SGrantType", SqlDbType.VarChar, 3)
        If strGTSim.Trim.Equals(String.Empty) Then
            myParams(2).Value = DBNull.Value
        Else
            myParams(2).Value = strGTSim
        End If

        ' Like @Appl_Target, this output is read only after ExecuteNonQuery returns. A DateTime
        ' output needs no Size.
        myParams(3) = New SqlParameter("@COMP_Target", SqlDbType.DateTime)
        myParams(3).Direction = ParameterDirection.Output

        Try
            SqlHelper.ExecuteNonQuery(strConect, CommandType.StoredProcedure, strSP, myParams)
            If myParams(3).Value Is DBNull.Value Then
                strTarget = String.Empty
            Else
                ' The day-first format drops the time part of the returned value, so two targets
                ' on the same day at different times come back as identical text.
                strTarget = Convert.ToDateTime(myParams(3).Value).ToString(strDateFormat)
            End If
        Catch ex As Exception
            strTarget = String.Empty
        End Try
        Return strTarget
    End Function

    ''' <summary>
    ''' Same contract as GetApplicationTarget, taking an approval date and a revised schedule date.
    ''' </summary>
    Public Function GetSL21Target(ByVal strDApproved As String, ByVal strDRevSch As String) As String
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSP As String = "SP_CAMS_GET_SL21_TARGET"
        ' Two date inputs and the output at index 2. There are no grant type parameters here, so
        ' both inputs go through DateTime.Parse with myDTFI whenever they are not blank.
        Dim myParams(2) As SqlParameter
        Dim strTarget As String = String.Empty

        myParams(0) = New SqlParameter("@dApproved", SqlDbType.DateTime)
        If strDApproved.Trim.Equals(String.Empty) Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = DateTime.Parse(strDApproved, myDTFI)
        End If

        ' Spaces-only text becomes NULL, as with @dApproved. Whatever the procedure returns for
        ' that case, a NULL result comes back as an empty string.
        myParams(1) = New SqlParameter("@dRevSche", SqlDbType.DateTime)
        If strDRevSch.Trim.Equals(String.Empty) Then
            myParams(1).Value = DBNull.Value
        Else
            myParams(1).Value = DateTime.Parse(strDRevSch, myDTFI)
        End If

        myParams(2) = New SqlParameter("@SL21_TARGET", SqlDbType.DateTime)
        myParams(2).Direction = ParameterDirection.Output

        Try
            SqlHelper.ExecuteNonQuery(strConect, CommandType.StoredProcedure, strSP, myParams)
            If myParams(2).Value Is DBNull.Value Then
                strTarget = String.Empty
            Else
                strTarget = Convert.ToDateTime(myParams(2).Value).ToString(strDateFormat)
            End If
        Catch ex As Exception
            strTarget = String.Empty
        End Try
        Return strTarget
    End Function

    ''' <summary>
    ''' Same contract as GetApplicationTarget, taking a contact date and a referral schedule date.
    ''' </summary>
    Public Function GetVisitTarget(ByVal strDContact As String, ByVal strDRefSch As String) As String
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSP As String = "SP_CAMS_GET_VISIT_TARGET"
        ' Same structure as GetSL21Target: the contact date and the RefSche date go in, and
        ' @VISIT_TARGET comes out at index 2.
        Dim myParams(2) As SqlParameter
        Dim strTarget As String = String.Empty

        myParams(0) = New SqlParameter("@dContact", SqlDbType.DateTime)
        If strDContact.Trim.Equals(String.Empty) Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = DateTime.Parse(strDContact, myDTFI)
        End If

        myParams(1) = New SqlParameter("@dRefSche", SqlDbType.DateTime)
        If strDRefSch.Trim.Equals(String.Empty) Then
            myParams(1).Value = DBNull.Value
        Else
            myParams(1).Value = DateTime.Parse(strDRefSch, myDTFI)
        End If

        myParams(2) = New SqlParameter("@VISIT_TARGET", SqlDbType.DateTime)
        myParams(2).Direction = ParameterDirection.Output

        Try
            SqlHelper.ExecuteNonQuery(strConect, CommandType.StoredProcedure, strSP, myParams)
            If myParams(2).Value Is DBNull.Value Then
                strTarget = String.Empty
            Else
                strTarget = Convert.ToDateTime(myParams(2).Value).ToString(strDateFormat)
            End If
        Catch ex As Exception
            ' A failed call and a DBNull output both end as an empty string, so a caller showing
            ' this value cannot tell a failed lookup from a case that has no visit target.
            strTarget = String.Empty
        End Try
        Return strTarget
    End Function
#End Region

    ''' <summary>
    ''' Counts matching cases and treats any positive count as existing. A failed call, or a NULL
    ''' result that CInt cannot convert, is caught and reported as False, the same as an unknown ID.
    ''' </summary>
    Public Function CaseExists(ByVal strCaseID As String) As Boolean
        Dim strSP As String = "SP_CAMS_GET_CASE_EXISTS"
        Dim myParams(0) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim iCases As Integer = 0

        ' @CASEID is Char with Size 6. An ID longer than six characters is cut to its first six
        ' before it is sent, so the count returned is for that shortened ID.
        myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
        myParams(0).Value = strCaseID

        Try
            ' ExecuteScalar returns the first column of the first row. If the procedure returns no
            ' rows, the result is Nothing and CInt(Nothing) gives 0, so an empty result also reads
            ' as "does not exist".
            iCases = CInt(SqlHelper.ExecuteScalar(strConect, CommandType.StoredProcedure, strSP, myParams))
        Catch ex As Exception
            iCases = 0
        End Try
        ' Any positive count gives True, including a duplicate count such as 2. Zero, a negative
        ' value or a failed call gives False.
        If iCases > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Callers look these tables up by name, so the procedure must return at least ten result sets
    ''' in exactly this order. Fewer sets make Tables(n) throw, and a reordered procedure silently
    ''' mislabels them.
    ''' </summary>
    Public Function GetDataForControls() As DataSet
        Dim strSP As String = "SP_CAMS_GET_CASE_CONTROLSDATA"
        Dim dsControlsData As DataSet
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")

        ' There is no Try here, so a failed call propagates to the caller. The DataSet arrives
        ' with the default table names Table, Table1 and so on, which the lines below replace by
        ' position.
        dsControlsData = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP)

        ' If the procedure returns more than ten result sets, the extra ones keep default names
        ' such as Table10 and this class ignores them.
        dsControlsData.Tables(0).TableName = "STATUS"
        dsControlsData.Tables(1).TableName = "REASONS"
        dsControlsData.Tables(2).TableName = "HA"
        dsControlsData.Tables(3).TableName = "GRANTTYPES"
        dsControlsData.Tables(4).TableName = "ARCHITECTS"
        dsControlsData.Tables(5).TableName = "CONTRACTORS"
        dsControlsData.Tables(6).TableName = "TA"
        dsControlsData.Tables(7).TableName = "GO"
        dsControlsData.Tables(8).TableName = "STAGES"
        dsControlsData.Tables(9).TableName = "QUARTERS"

        Return dsControlsData
    End Function

    ''' <summary>
    ''' Loads one case and its contractor estimates. Errors from either reader propagate to the
    ''' caller.
    ''' </summary>
    Public Function GetCaseByID(ByVal strCaseID As String) As EC_Case
        Const strSP As String = "SP_CAMS_GET_CASEBYID"
        Dim dr As SqlDataReader
        Dim myParams(0) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim myEC_Case As New EC_Case

        Try
            ' The parameter is built inside the Try, so even an error here goes through Finally.
            ' At that point dr is still Nothing, which the check in Finally allows for.
            myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            myParams(0).Value = strCaseID

            ' The reader is forward-only and holds its connection open for the whole loop below,
            ' including each nested estimates query. If a named column is not in the result,
            ' dr(name) throws IndexOutOfRangeException, which is rethrown to the caller.
            dr = SqlHelper.ExecuteReader(strConect, CommandType.StoredProcedure, strSP, myParams)

            With myEC_Case
                ' If the procedure returns no row, the EC_Case created above is returned with its
                ' initial values and never Nothing. If it returns several rows, each row
                ' overwrites the last and the final row wins.
                Do While dr.Read()

                    ' IIf evaluates both branches, so the column is read in either case. That is
                    ' harmless here because reading a column has no side effect.
                    .AddedBy = IIf(dr("ADDEDBY") Is DBNull.Value, String.Empty, dr("ADDEDBY"))
                    ' Date columns use an explicit If rather than IIf. Convert.ToDateTime throws
                    ' on DBNull, and IIf would evaluate it even when the column is NULL.
                    If dr("CANCDATE") Is DBNull.Value Then
                        .Cancdate = String.Empty
                    Else
                        ' Only the date survives the round trip: the time part is dropped by the
                        ' dd/MM/yyyy format, so saving the case again stores midnight.
                        .Cancdate = Convert.ToDateTime(dr("CANCDATE")).ToString(strDateFormat)
                    End If

                    If dr("APPAPROVAL") Is DBNull.Value Then
                        .AppAproval = String.Empty
                    Else
                        .AppAproval = Convert.ToDateTime(dr("APPAPROVAL")).ToString(strDateFormat)
                    End If
                    ' Non-date values are taken as the reader returns them and become text when
                    ' assigned to the property. SaveCase and UpdateCase later send this text to a
                    ' Decimal parameter, so it has to stay in a form SqlClient can convert back.
                    .AppClientPortion = IIf(dr("APPCLIENTPORTION") Is DBNull.Value, String.Empty, dr("APPCLIENTPORTION"))
                    If dr("APPDATE") Is DBNull.Value Then
                        .AppDate = String.Empty
                    Else
                        .AppDate = Convert.ToDateTime(dr("APPDATE")).ToString(strDateFormat)
                    End If
                    .AppFoldInt = IIf(dr("APPFOLDINT") Is DBNull.Value, String.Empty, dr("APPFOLDINT"))
                    .ApplIDN = IIf(dr("APPLIDN") Is DBNull.Value, String.Empty, dr("APPLIDN"))
                    .AppMoney = IIf(dr("APPMONEY") Is DBNull.Value, String.Empty, dr("APPMONEY"))
                    .AppMoneyDesc = IIf(dr("APPMONEYDESC") Is DBNull.Value, String.Empty, dr("APPMONEYDESC"))
                    If dr("APPREVSCH") Is DBNull.Value Then
                        .AppRevSch = String.Empty
                    Else
                        .AppRevSch = Convert.ToDateTime(dr("APPREVSCH")).ToString(strDateFormat)
                    End If
                    .AppSL20A = IIf(dr("APPSL20A") Is DBNull.Value, String.Empty, dr("APPSL20A"))
                    .AppSl20B = IIf(dr("APPSL20B") Is DBNull.Value, String.Empty, dr("APPSL20B"))
                    .AppSL20C = IIf(dr("APPSL20C") Is DBNull.Value, String.Empty, dr("APPSL20C"))
                    If dr("APPSL20REC") Is DBNull.Value Then
                        .AppSL20Rec = String.Empty
                    Else
                        .AppSL20Rec = Convert.ToDateTime(dr("APPSL20REC")).ToString(strDateFormat)
                    End If
                    If dr("APPSL20REQ") Is DBNull.Value Then
                        .AppSL20Req = String.Empty
                    Else
                        .AppSL20Req = Convert.ToDateTime(dr("APPSL20REQ")).ToString(strDateFormat)
                    End If
                    If dr("APPSL21") Is DBNull.Value Then
                        .AppSL21 = String.Empty
                    Else
                        .AppSL21 = Convert.ToDateTime(dr("APPSL21")).ToString(strDateFormat)
                    End If
                    .ArchBControl = IIf(dr("ARCHBCONTROL") Is DBNull.Value, String.Empty, dr("ARCHBCONTROL"))
                    ' SaveCase and UpdateCase trim this value before sending it as @GO, so
                    ' trailing padding read here does not travel back. A value that is empty after
                    ' trimming is sent as NULL.
                    .GrantOfficeId = IIf(dr("GRANTOFFICEID") Is DBNull.Value, String.Empty, dr("GRANTOFFICEID"))
                    If dr("ARCHSPREC") Is DBNull.Value Then
                        .ArchSPRec = String.Empty
                    Else
                        .ArchSPRec = Convert.ToDateTime(dr("ARCHSPREC")).ToString(strDateFormat)
                    End If
                    If dr("ARCHSPREQ") Is DBNull.Value Then
                        .ArchSPReq = String.Empty
                    Else
                        .ArchSPReq = Convert.ToDateTime(dr("ARCHSPREQ")).ToString(strDateFormat)
                    End If
                    If dr("ARCHWDREC") Is DBNull.Value Then
                        .ArchWDRec = String.Empty
                    Else
                        .ArchWDRec = Convert.ToDateTime(dr("ARCHWDREC")).ToString(strDateFormat)
                    End If
                    If dr("ARCHWDREQ") Is DBNull.Value Then
                        .ArchWDReq = String.Empty
                    Else
                        .ArchWDReq = Convert.ToDateTime(dr("ARCHWDREQ")).ToString(strDateFormat)
                    End If
                    ' CaseID must be assigned before the estimates are fetched further down,
                    ' because GetCoEstimatesByCase is called with .CaseID.
                    .CaseID = IIf(dr("CASEID") Is DBNull.Value, String.Empty, dr("CASEID"))
                    .CDLandCons = IIf(dr("CDLANDCONS") Is DBNull.Value, String.Empty, dr("CDLANDCONS"))
                    If dr("CDLANDREC") Is DBNull.Value Then
                        .CDLandRec = String.Empty
                    Else
                        .CDLandRec = Convert.ToDateTime(dr("CDLANDREC")).ToString(strDateFormat)
                    End If
                    If dr("CDLANDREQ") Is DBNull.Value Then
                        .CDLandReq = String.Empty
                    Else
                        .CDLandReq = Convert.ToDateTime(dr("CDLANDREQ")).ToString(strDateFormat)
                    End If
                    .CDMortCons = IIf(dr("CDMORTCONS") Is DBNull.Value, String.Empty, dr("CDMORTCONS"))
                    If dr("CDMORTREC") Is DBNull.Value Then
                        .CDMortRec = String.Empty
                    Else
                        .CDMortRec = Convert.ToDateTime(dr("CDMORTREC")).ToString(strDateFormat)
                    End If
                    If dr("CDMORTREQ") Is DBNull.Value Then
                        .CDMortReq = String.Empty
                    Else
                        .CDMortReq = Convert.ToDateTime(dr("CDMORTREQ")).ToString(strDateFormat)
                    End If
                    .CDProof = IIf(dr("CDPROOF") Is DBNull.Value, String.Empty, dr("CDPROOF"))
                    If dr("CDPROOFREC") Is DBNull.Value Then
                        .CDProofRec = String.Empty
                    Else
                        .CDProofRec = Convert.ToDateTime(dr("CDPROOFREC")).ToString(strDateFormat)
                    End If
                    If dr("CDPROOFREQ") Is DBNull.Value Then
                        .CDProofReq = String.Empty
                    Else
                        .CDProofReq = Convert.ToDateTime(dr("CDPROOFREQ")).ToString(strDateFormat)
                    End If
                    ' SaveCase sends both AddedBy and ChangedBy, but UpdateCase sends only
                    ' ChangedBy. SaveCoEstimates still stamps both onto every estimate it inserts,
                    ' so after an update the estimate rows carry the AddedBy held on this loaded
                    ' case.
                    .ChangedBy = IIf(dr("CHANGEDBY") Is DBNull.Value, String.Empty, dr("CHANGEDBY"))
                    ' This opens a second reader on its own connection while dr is still open,
                    ' once for each row read.
                    .CoEstimates = GetCoEstimatesByCase(.CaseID)
                    .Comments = IIf(dr("COMMENTS") Is DBNull.Value, String.Empty, dr("COMMENTS"))
                    .ContractorId = IIf(dr("CONTRACTORID") Is DBNull.Value, String.Empty, dr("CONTRACTORID"))
                    .GrantTypeId = IIf(dr("GRANTTYPEID") Is DBNull.Value, String.Empty, dr("GRANTTYPEID"))
                    .HA = IIf(dr("HA") Is DBNull.Value, String.Empty, dr("HA"))
                    If dr("OGAMDSCHE") Is DBNull.Value Then
                        .OGAmdSche = String.Empty
                    Else
                        .OGAmdSche = Convert.ToDateTime(dr("OGAMDSCHE")).ToString(strDateFormat)
                    End If
                    If dr("OGCCONTACT") Is DBNull.Value Then
                        .OGCContact = String.Empty
                    Else
                        .OGCContact = Convert.ToDateTime(dr("OGCCONTACT")).ToString(strDateFormat)
                    End If
                    If dr("OGCVISITED") Is DBNull.Value Then
                        .OGCVisited = String.Empty
                    Else
                        .OGCVisited = Convert.ToDateTime(dr("OGCVISITED")).ToString(strDateFormat)
                    End If
                    .OGRefNum = IIf(dr("OGREFNUM") Is DBNull.Value, String.Empty, dr("OGREFNUM"))
                    If dr("OGREFSCHE") Is DBNull.Value Then
                        .OGRefSche = String.Empty
                    Else
                        .OGRefSche = Convert.ToDateTime(dr("OGREFSCHE")).ToString(strDateFormat)
                    End If
                    .OGSGrantTypeId = IIf(dr("OGSGRANTTYPEID") Is DBNull.Value, String.Empty, dr("OGSGRANTTYPEID"))
                    .OGSimult = IIf(dr("OGSIMULT") Is DBNull.Value, String.Empty, dr("OGSIMULT"))
                    .OGSRefNum = IIf(dr("OGSREFNUM") Is DBNull.Value, String.Empty, dr("OGSREFNUM"))
                    .ProfessionalId = IIf(dr("PROFESSIONALID") Is DBNull.Value, String.Empty, dr("PROFESSIONALID"))
                    .ReasonId = IIf(dr("REASONID") Is DBNull.Value, String.Empty, dr("REASONID"))
                    ' SaveCase and UpdateCase compare this value with the exact text 1 to decide
                    ' whether reminders are recalculated. Any other content, including an empty
                    ' string, skips that step.
                    .Reminder = IIf(dr("REMINDER") Is DBNull.Value, String.Empty, dr("REMINDER"))
                    If dr("SL21CONFASSIG") Is DBNull.Value Then
                        .SL21ConfAssig = String.Empty
                    Else
                        .SL21ConfAssig = Convert.ToDateTime(dr("SL21CONFASSIG")).ToString(strDateFormat)
                    End If
                    If dr("SL21ONSITE") Is DBNull.Value Then
                        .SL21OnSite = String.Empty
                    Else
                        .SL21OnSite = Convert.ToDateTime(dr("SL21ONSITE")).ToString(strDateFormat)
                    End If
                    ' Neither the insert nor the update procedure receives Stage. Both save paths
                    ' overwrite it with the value returned by SP_CAMS_SET_UPDATE_CASE_STAGE before
                    ' reminders are recalculated.
                    .Stage = IIf(dr("STAGE") Is DBNull.Value, String.Empty, dr("STAGE"))
                    ' The save paths compare Status with STATUS_CANCELLED and STATUS_CLOSED and
                    ' send it as VarChar 2, so only its first two characters reach the database.
                    .Status = IIf(dr("STATUS") Is DBNull.Value, String.Empty, dr("STATUS"))
                    .TA = IIf(dr("TA") Is DBNull.Value, String.Empty, dr("TA"))
                    .WCBControl = IIf(dr("WCBCONTROL") Is DBNull.Value, String.Empty, dr("WCBCONTROL"))
                    .WCCommCard = IIf(dr("WCCOMMCARD") Is DBNull.Value, String.Empty, dr("WCCOMMCARD"))
                    If dr("WCCOMP") Is DBNull.Value Then
                        .WCCOMP = String.Empty
                    Else
                        .WCCOMP = Convert.ToDateTime(dr("WCCOMP")).ToString(strDateFormat)
                    End If
                    .WCCompCard = IIf(dr("WCCOMPCARD") Is DBNull.Value, String.Empty, dr("WCCOMPCARD"))
                    If dr("WCCOS") Is DBNull.Value Then
                        .WCCOS = String.Empty
                    Else
                        .WCCOS = Convert.ToDateTime(dr("WCCOS")).ToString(strDateFormat)
                    End If
                    If dr("WCDATEREC") Is DBNull.Value Then
                        .WCDateRec = String.Empty
                    Else
                        .WCDateRec = Convert.ToDateTime(dr("WCDATEREC")).ToString(strDateFormat)
                    End If
                    .WCDescDoc = IIf(dr("WCDESCDOC") Is DBNull.Value, String.Empty, dr("WCDESCDOC"))
                    .WCFinalInv = IIf(dr("WCFINALINV") Is DBNull.Value, String.Empty, dr("WCFINALINV"))
                    .WCGrant = IIf(dr("WCGRANT") Is DBNull.Value, String.Empty, dr("WCGRANT"))
                    .WCHR7 = IIf(dr("WCHR7") Is DBNull.Value, String.Empty, dr("WCHR7"))
                    .WCNICEIC = IIf(dr("WCNICEIC") Is DBNull.Value, String.Empty, dr("WCNICEIC"))
                    .WCOtherDoc = IIf(dr("WCOTHERDOC") Is DBNull.Value, String.Empty, dr("WCOTHERDOC"))
                    .WCOverCost = IIf(dr("WCOVERCOST") Is DBNull.Value, String.Empty, dr("WCOVERCOST"))
                    .WCSGrant = IIf(dr("WCSGRANT") Is DBNull.Value, String.Empty, dr("WCSGRANT"))
                    .WCSnag = IIf(dr("WCSNAG") Is DBNull.Value, String.Empty, dr("WCSNAG"))
                    .WCSOverCost = IIf(dr("WCSOVERCOST") Is DBNull.Value, String.Empty, dr("WCSOVERCOST"))
                Loop
            End With

        Catch ex As Exception
            Throw ex
        Finally
            ' The connection-string overload of SqlHelper.ExecuteReader owns the connection it
            ' opens, so closing the reader also closes that connection.
            If Not dr Is Nothing Then
                dr.Close()
            End If
        End Try

        Return myEC_Case
    End Function

    ''' <summary>
    ''' Reads every estimate row for a case into a new EC_CoEstimates array, one element per row, in
    ''' the order the procedure returns them. GetCaseByID calls it once for each case row it reads.
    ''' The array also holds CaseID and Name, but SaveCoEstimates never sends either: it uses the
    ''' owning case's ID and sends only ContractorID, the two dates and NewEstimate. The reader and
    ''' its connection are released in Finally, whether the loop ends normally or throws.
    ''' </summary>
    Private Function GetCoEstimatesByCase(ByVal strCaseID As String) As EC_CoEstimates()
        Const strSP As String = "SP_CAMS_GET_COESTIMATESBYCASE"
        Dim dr As SqlDataReader
        Dim myParams(0) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim myEC_Coestimate() As EC_CoEstimates

        Try
            myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            myParams(0).Value = strCaseID

            dr = SqlHelper.ExecuteReader(strConect, CommandType.StoredProcedure, strSP, myParams)
            ' i is both the next free index and, after the loop, the number of rows read. With
            ' three rows the array ends with bounds 0 to 2.
            Dim i As Integer = 0
            Do While dr.Read()

                ' The array grows by one slot per row, so n rows cost n reallocations. With no
                ' rows the array is never dimensioned and the method returns Nothing, which
                ' SaveCoEstimates accepts.
                ReDim Preserve myEC_Coestimate(i)
                myEC_Coestimate(i) = New EC_CoEstimates
                With myEC_Coestimate(i)
                    .CaseID = IIf(dr("CASEID") Is DBNull.Value, String.Empty, dr("CASEID"))
                    ' A NULL contractor becomes 0, not an empty string, because ContractorID is
                    ' sent back later as an Int parameter.
                    .ContractorID = IIf(dr("CONTRACTORID") Is DBNull.Value, 0, dr("CONTRACTORID"))
                    ' COMPANYNAME fills the estimate's Name, but SaveCoEstimates does not send
                    ' Name, so an edit to it is not stored by this class.
                    .Name = IIf(dr("COMPANYNAME") Is DBNull.Value, String.Empty, dr("COMPANYNAME"))
                    If dr("DATEREQ") Is DBNull.Value Then
                        .DateReq = String.Empty
                    Else
                        .DateReq = Convert.ToDateTime(dr("DATEREQ")).ToString(strDateFormat)
                    End If
                    If dr("DATEREC") Is DBNull.Value Then
                        .DateRec = String.Empty
                    Else
                        .DateRec = Convert.ToDateTime(dr("DATEREC")).ToString(strDateFormat)
                    End If
                    ' SaveCoEstimates sends NewEstimate back as Char 1, so only its first
                    ' character is stored.
                    .NewEstimate = IIf(dr("NEWESTIMATE") Is DBNull.Value, String.Empty, dr("NEWESTIMATE"))
                End With
                i = i + 1
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
        End Try

        Return myEC_Coestimate
    End Function

    ''' <summary>
    ''' Returns Nothing when the call fails, so callers must check for Nothing before using the
    ''' tables.
    ''' </summary>
    Public Function GetRemindersByCase(ByVal strCaseID As String) As DataSet
        Const strSP As String = "SP_CAMS_GET_REMINDERSBYCASE"
        Dim myParams(0) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsReminders As DataSet

        Try
            myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            myParams(0).Value = strCaseID

            ' A failed call leaves dsReminders as Nothing through the Catch. On success it holds
            ' whatever result sets the procedure returns, under the default names Table, Table1
            ' and so on, because no table is renamed here.
            dsReminders = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)
        Catch ex As Exception
            dsReminders = Nothing
        End Try

        Return dsReminders
    End Function

    ''' <summary>
    ''' Paged search. Text filters left empty are sent as empty strings, not NULL.
    ''' </summary>
    Public Function GetCases(ByVal nPage As Integer, ByVal nRecordsPerPage As Integer, ByVal strIsFromMyCases As String, Optional ByVal strCaseID As String = "", Optional ByVal strRefNum As String = "", Optional ByVal strSimRefNum As String = "", Optional ByVal strGT As String = "", Optional ByVal strSimGT As String = "", Optional ByVal strSurname As String = "", Optional ByVal strAddress As String = "", Optional ByVal strPostcode As String = "", Optional ByVal strStatus As String = "", Optional ByVal strGO As String = "", Optional ByVal strStage As String = "", Optional ByVal strHA As String = "", Optional ByVal strTA As String = "", Optional ByVal strContractorID As String = "") As DataSet
        Const strSP As String = "SP_CAMS_GET_CASES"
        ' The bound 16 gives 17 parameters: paging at 0 and 1, text filters at 2 to 12, integer
        ' filters at 13 to 15 and the flag at 16. All of them are sent on every call.
        Dim myParams(16) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsCases As DataSet

        myParams(0) = New SqlParameter("@PAGE", SqlDbType.Int)
        ' Page number and page size are passed through without checks, so how zero or negative
        ' values behave is decided by the procedure.
        myParams(0).Value = nPage

        myParams(1) = New SqlParameter("@RECORDSPERPAGE", SqlDbType.Int)
        myParams(1).Value = nRecordsPerPage

        ' Each text filter is sent exactly as given, with no trimming and no NULL mapping. A
        ' VarChar size caps what is transmitted, so a value longer than its size is cut without
        ' warning.
        myParams(2) = New SqlParameter("@CASEID", SqlDbType.VarChar, 6)
        myParams(2).Value = strCaseID

        myParams(3) = New SqlParameter("@OGREFNUM", SqlDbType.VarChar, 10)
        myParams(3).Value = strRefNum

        ' @SIMREFNUM and @SIMGRANTTYPE take a single character, so only the first character of
        ' each of these filters is sent.
        myParams(4) = New SqlParameter("@SIMREFNUM", SqlDbType.VarChar, 1)
        myParams(4).Value = strSimRefNum

        myParams(5) = New SqlParameter("@GRANTTYPEID", SqlDbType.VarChar, 3)
        myParams(5).Value = strGT

        myParams(6) = New SqlParameter("@SIMGRANTTYPE", SqlDbType.VarChar, 1)
        myParams(6).Value = strSimGT

        myParams(7) = New SqlParameter("@SURNAME", SqlDbType.VarChar, 100)
        myParams(7).Value = strSurname

        myParams(8) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
        myParams(8).Value = strAddress

        ' With Size 7, an eight-character postcode filter reaches @POSTCODE as its first seven
        ' characters, so the search runs on the shortened text.
        myParams(9) = New SqlParameter("@POSTCODE", SqlDbType.VarChar, 7)
        myParams(9).Value = strPostcode

        myParams(10) = New SqlParameter("@STATUS", SqlDbType.VarChar, 2)
        myParams(10).Value = strStatus

        myParams(11) = New SqlParameter("@GO", SqlDbType.VarChar, 2)
        myParams(11).Value = strGO

        myParams(12) = New SqlParameter("@STAGE", SqlDbType.VarChar, 6)
        myParams(12).Value = strStage

        myParams(13) = New SqlParameter("@HA", SqlDbType.Int)
        ' An empty HA, TA or contractor filter is sent as 0, not NULL. Text that is not a whole
        ' number makes Int32.Parse throw before the procedure runs.
        If strHA.Trim().Equals(String.Empty) Then
            myParams(13).Value = 0
        Else
            ' Int32.Parse accepts leading and trailing white space and a sign, so " 12 " becomes
            ' 12. A value outside the Int32 range throws OverflowException rather than
            ' FormatException.
            myParams(13).Value = Int32.Parse(strHA)
        End If

        myParams(14) = New SqlParameter("@TA", SqlDbType.Int)
        If strTA.Trim().Equals(String.Empty) Then
            myParams(14).Value = 0
        Else
            myParams(14).Value = Int32.Parse(strTA)
        End If


        myParams(15) = New SqlParameter("@CONTRACTORID", SqlDbType.Int)
        If strContractorID.Trim().Equals(String.Empty) Then
            myParams(15).Value = 0
        Else
            myParams(15).Value = Int32.Parse(strContractorID)
        End If


        ' Sent as given, a one-character flag passed in by the caller.
        myParams(16) = New SqlParameter("@ISFROMMYCASES", SqlDbType.VarChar, 1)
        myParams(16).Value = strIsFromMyCases

        ' There is no Try here, so a database error propagates to the caller, just as a parse
        ' error above does.
        dsCases = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)

        Return dsCases
    End Function

    ''' <summary>
    ''' Inserts a new case and, in the same transaction, sets its stage, inserts its estimates and,
    ''' when the reminder flag allows, recalculates its reminders. All parameters are built first,
    ''' outside any Try. Then one connection and one transaction are opened and every step runs
    ''' through sqlTran. The method returns True only after Commit. Any failure inside the Try rolls
    ''' everything back, returns False and puts the exception message in strErrorMsg. prmCase is
    ''' changed in place: CaseID and Stage are written from procedure outputs.
    ''' </summary>
    Public Function SaveCase(ByVal prmCase As EC_Case, ByVal strOrigin As String, Optional ByRef strErrorMsg As String = "") As Boolean
        Const strSP As String = "SP_CAMS_SET_INSERT_CASE"
        ' The bound 68 gives 69 slots, indexes 0 to 68. SqlClient binds stored procedure
        ' parameters by name, so the slot order matters only to this code, which reads the case ID
        ' back from slot 65.
        Dim myParams(68) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim bolSuccess As Boolean = False
        Dim sqlConn As SqlConnection
        Dim sqlTran As SqlTransaction

        ' All parameters are built before the connection opens. A malformed date string makes
        ' DateTime.Parse throw here, outside the Try, so the exception reaches the caller and
        ' strErrorMsg stays untouched.
        With prmCase
            ' Every date property goes through the same test. Text that is empty after trimming
            ' becomes DBNull, and any other text is parsed day-first untrimmed. A property that is
            ' Nothing makes .Trim throw NullReferenceException, so every string property read here
            ' must hold at least an empty string.
            myParams(0) = New SqlParameter("@APPAPROVAL", SqlDbType.DateTime)
            If .AppAproval.Trim.Equals(String.Empty) Then
                myParams(0).Value = DBNull.Value
            Else
                myParams(0).Value = DateTime.Parse(.AppAproval, myDTFI)
            End If

            myParams(1) = New SqlParameter("@APPCLIENTPORTION", SqlDbType.Decimal)
            If .AppClientPortion.Trim.Equals(String.Empty) Then
                myParams(1).Value = DBNull.Value
            Else
                ' The decimal text is passed as a string and converted only when the command runs.
                ' So text that is not a number fails inside the Try below, rolls back, and is
                ' reported through strErrorMsg.
                myParams(1).Value = .AppClientPortion
            End If

            myParams(2) = New SqlParameter("@APPDATE", SqlDbType.DateTime)
            If .AppDate.Trim.Equals(String.Empty) Then
                myParams(2).Value = DBNull.Value
            Else
                myParams(2).Value = DateTime.Parse(.AppDate, myDTFI)
            End If

            myParams(3) = New SqlParameter("@APPFOLDINT", SqlDbType.Decimal)
            If .AppFoldInt.Trim.Equals(String.Empty) Then
                myParams(3).Value = DBNull.Value
            Else
                myParams(3).Value = .AppFoldInt
            End If

            ' Char and VarChar fields such as this one are sent exactly as held, so an empty
            ' property reaches the procedure as an empty string, not NULL. Only date, numeric, ID
            ' and comment fields turn empty text into DBNull.
            myParams(4) = New SqlParameter("@APPLIDN", SqlDbType.Char, 9)
            ' ApplIDN is fixed-width Char 9, so a longer value is cut to nine characters when it
            ' is sent.
            myParams(4).Value = .ApplIDN

            myParams(5) = New SqlParameter("@APPMONEY", SqlDbType.Char, 1)
            myParams(5).Value = .AppMoney

            myParams(6) = New SqlParameter("@APPMONEYDESC", SqlDbType.VarChar, 70)
            myParams(6).Value = .AppMoneyDesc

            myParams(7) = New SqlParameter("@APPREVSCH", SqlDbType.DateTime)
            If .AppRevSch.Trim.Equals(String.Empty) Then
                myParams(7).Value = DBNull.Value
            Else
                myParams(7).Value = DateTime.Parse(.AppRevSch, myDTFI)
            End If

            myParams(8) = New SqlParameter("@APPSL20A", SqlDbType.Char, 1)
            myParams(8).Value = .AppSL20A

            myParams(9) = New SqlParameter("@APPSL20B", SqlDbType.Char, 1)
            myParams(9).Value = .AppSl20B

            myParams(10) = New SqlParameter("@APPSL20C", SqlDbType.Char, 1)
            myParams(10).Value = .AppSL20C

            myParams(11) = New SqlParameter("@APPSL20REC", SqlDbType.DateTime)
            If .AppSL20Rec.Trim.Equals(String.Empty) Then
                myParams(11).Value = DBNull.Value
            Else
                myParams(11).Value = DateTime.Parse(.AppSL20Rec, myDTFI)
            End If

            myParams(12) = New SqlParameter("@APPSL20REQ", SqlDbType.DateTime)
            If .AppSL20Req.Trim.Equals(String.Empty) Then
                myParams(12).Value = DBNull.Value
            Else
                myParams(12).Value = DateTime.Parse(.AppSL20Req, myDTFI)
            End If

            myParams(13) = New SqlParameter("@APPSL21", SqlDbType.DateTime)
            If .AppSL21.Trim.Equals(String.Empty) Then
                myParams(13).Value = DBNull.Value
            Else
                myParams(13).Value = DateTime.Parse(.AppSL21, myDTFI)
            End If

            myParams(14) = New SqlParameter("@ARCHBCONTROL", SqlDbType.Char, 1)
            myParams(14).Value = .ArchBControl

            myParams(15) = New SqlParameter("@ARCHSPREC", SqlDbType.DateTime)
            If .ArchSPRec.Trim.Equals(String.Empty) Then
                myParams(15).Value = DBNull.Value
            Else
                myParams(15).Value = DateTime.Parse(.ArchSPRec, myDTFI)
            End If

            myParams(16) = New SqlParameter("@ARCHSPREQ", SqlDbType.DateTime)
            If .ArchSPReq.Trim.Equals(String.Empty) Then
                myParams(16).Value = DBNull.Value
            Else
                myParams(16).Value = DateTime.Parse(.ArchSPReq, myDTFI)
            End If

            myParams(17) = New SqlParameter("@ARCHWDREC", SqlDbType.DateTime)
            If .ArchWDRec.Trim.Equals(String.Empty) Then
                myParams(17).Value = DBNull.Value
            Else
                myParams(17).Value = DateTime.Parse(.ArchWDRec, myDTFI)
            End If

            myParams(18) = New SqlParameter("@ARCHWDREQ", SqlDbType.DateTime)
            If .ArchWDReq.Trim.Equals(String.Empty) Then
                myParams(18).Value = DBNull.Value
            Else
                myParams(18).Value = DateTime.Parse(.ArchWDReq, myDTFI)
            End If

            myParams(19) = New SqlParameter("@CDLandCons", SqlDbType.Char, 1)
            myParams(19).Value = .CDLandCons

            myParams(20) = New SqlParameter("@CDLANDREC", SqlDbType.DateTime)
            If .CDLandRec.Trim.Equals(String.Empty) Then
                myParams(20).Value = DBNull.Value
            Else
                myParams(20).Value = DateTime.Parse(.CDLandRec, myDTFI)
            End If

            myParams(21) = New SqlParameter("@CDLANDREQ", SqlDbType.DateTime)
            If .CDLandReq.Trim.Equals(String.Empty) Then
                myParams(21).Value = DBNull.Value
            Else
                myParams(21).Value = DateTime.Parse(.CDLandReq, myDTFI)
            End If

            myParams(22) = New SqlParameter("@CDMORTCONS", SqlDbType.Char, 1)
            myParams(22).Value = .CDMortCons

            myParams(23) = New SqlParameter("@CDMORTREC", SqlDbType.DateTime)
            If .CDMortRec.Trim.Equals(String.Empty) Then
                myParams(23).Value = DBNull.Value
            Else
                myParams(23).Value = DateTime.Parse(.CDMortRec, myDTFI)
            End If

            myParams(24) = New SqlParameter("@CDMORTREQ", SqlDbType.DateTime)
            If .CDMortReq.Trim.Equals(String.Empty) Then
                myParams(24).Value = DBNull.Value
            Else
                myParams(24).Value = DateTime.Parse(.CDMortReq, myDTFI)
            End If

            myParams(25) = New SqlParameter("@CDPROOF", SqlDbType.Char, 1)
            myParams(25).Value = .CDProof

            myParams(26) = New SqlParameter("@CDPROOFREC", SqlDbType.DateTime)
            If .CDProofRec.Trim.Equals(String.Empty) Then
                myParams(26).Value = DBNull.Value
            Else
                myParams(26).Value = DateTime.Parse(.CDProofRec, myDTFI)
            End If

            myParams(27) = New SqlParameter("@CDPROOFREQ", SqlDbType.DateTime)
            If .CDProofReq.Trim.Equals(String.Empty) Then
                myParams(27).Value = DBNull.Value
            Else
                myParams(27).Value = DateTime.Parse(.CDProofReq, myDTFI)
            End If

            myParams(28) = New SqlParameter("@COMMENTS", SqlDbType.Text)
            If .Comments.Trim.Equals(String.Empty) Then
                myParams(28).Value = DBNull.Value
            Else
                myParams(28).Value = .Comments
            End If

            myParams(29) = New SqlParameter("@CONTRACTORID", SqlDbType.Int)
            ' ContractorId is text sent to an Int parameter, and the conversion happens only when
            ' the command runs, inside the Try. Text such as 12a therefore fails there, rolls back
            ' the transaction and is reported through strErrorMsg. HA, ProfessionalId and TA
            ' behave the same way.
            If .ContractorId.Trim.Equals(String.Empty) Then
                myParams(29).Value = DBNull.Value
            Else
                myParams(29).Value = .ContractorId
            End If

            myParams(30) = New SqlParameter("@GRANTTYPEID", SqlDbType.Char, 3)
            ' GrantTypeId and OGSGrantTypeId are Char fields, but unlike the other Char fields
            ' they become NULL when empty. UpdateReminderStatus applies the same rule again when
            ' it sends them.
            If .GrantTypeId.Trim.Equals(String.Empty) Then
                myParams(30).Value = DBNull.Value
            Else
                myParams(30).Value = .GrantTypeId
            End If

            myParams(31) = New SqlParameter("@HA", SqlDbType.Int)
            If .HA.Trim.Equals(String.Empty) Then
                myParams(31).Value = DBNull.Value
            Else
                myParams(31).Value = .HA
            End If

            myParams(32) = New SqlParameter("@OGAMDSCHE", SqlDbType.DateTime)
            If .OGAmdSche.Trim.Equals(String.Empty) Then
                myParams(32).Value = DBNull.Value
            Else
                myParams(32).Value = DateTime.Parse(.OGAmdSche, myDTFI)
            End If

            myParams(33) = New SqlParameter("@OGCCONTACT", SqlDbType.DateTime)
            If .OGCContact.Trim.Equals(String.Empty) Then
                myParams(33).Value = DBNull.Value
            Else
                myParams(33).Value = DateTime.Parse(.OGCContact, myDTFI)
            End If

            myParams(34) = New SqlParameter("@OGCVISITED", SqlDbType.DateTime)
            If .OGCVisited.Trim.Equals(String.Empty) Then
                myParams(34).Value = DBNull.Value
            Else
                myParams(34).Value = DateTime.Parse(.OGCVisited, myDTFI)
            End If

            myParams(35) = New SqlParameter("@OGREFNUM", SqlDbType.VarChar, 10)
            myParams(35).Value = .OGRefNum

            myParams(36) = New SqlParameter("@OGREFSCHE", SqlDbType.DateTime)
            If .OGRefSche.Trim.Equals(String.Empty) Then
                myParams(36).Value = DBNull.Value
            Else
                myParams(36).Value = DateTime.Parse(.OGRefSche, myDTFI)
            End If

            myParams(37) = New SqlParameter("@OGSGRANTTYPEID", SqlDbType.Char, 3)
            If .OGSGrantTypeId.Trim.Equals(String.Empty) Then
                myParams(37).Value = DBNull.Value
            Else
                myParams(37).Value = .OGSGrantTypeId
            End If

            myParams(38) = New SqlParameter("@OGSIMULT", SqlDbType.Char, 1)
            myParams(38).Value = .OGSimult

            myParams(39) = New SqlParameter("@OGSREFNUM", SqlDbType.VarChar, 10)
            myParams(39).Value = .OGSRefNum

            myParams(40) = New SqlParameter("@PROFESSIONALID", SqlDbType.Int)
            If .ProfessionalId.Trim.Equals(String.Empty) Then
                myParams(40).Value = DBNull.Value
            Else
                myParams(40).Value = .ProfessionalId
            End If

            myParams(41) = New SqlParameter("@REASONID", SqlDbType.Char, 2)
            ' ReasonId also becomes NULL when empty. A non-empty value is sent untrimmed and cut
            ' to two characters.
            If .ReasonId.Trim().Equals(String.Empty) Then
                myParams(41).Value = DBNull.Value
            Else
                myParams(41).Value = .ReasonId
            End If

            myParams(42) = New SqlParameter("@REMINDER", SqlDbType.Char, 1)
            ' Reminder is stored as sent, and the same in-memory value decides below whether
            ' UpdateReminderStatus runs, so the stored flag and the action taken agree.
            myParams(42).Value = .Reminder

            myParams(43) = New SqlParameter("@SL21CONFASSIG", SqlDbType.DateTime)
            If .SL21ConfAssig.Trim.Equals(String.Empty) Then
                myParams(43).Value = DBNull.Value
            Else
                myParams(43).Value = DateTime.Parse(.SL21ConfAssig, myDTFI)
            End If

            myParams(44) = New SqlParameter("@SL21ONSITE", SqlDbType.DateTime)
            If .SL21OnSite.Trim.Equals(String.Empty) Then
                myParams(44).Value = DBNull.Value
            Else
                myParams(44).Value = DateTime.Parse(.SL21OnSite, myDTFI)
            End If

            myParams(45) = New SqlParameter("@STATUS", SqlDbType.VarChar, 2)
            ' Status goes out as held, even when it is empty. The same in-memory value is what the
            ' reminder test compares against STATUS_CANCELLED and STATUS_CLOSED.
            myParams(45).Value = .Status

            myParams(46) = New SqlParameter("@TA", SqlDbType.Int)
            If .TA.Trim.Equals(String.Empty) Then
                myParams(46).Value = DBNull.Value
            Else
                myParams(46).Value = .TA
            End If

            myParams(47) = New SqlParameter("@WCBCONTROL", SqlDbType.Char, 1)
            myParams(47).Value = .WCBControl

            myParams(48) = New SqlParameter("@WCCOMMCARD", SqlDbType.Char, 1)
            myParams(48).Value = .WCCommCard

            myParams(49) = New SqlParameter("@WCCOMP", SqlDbType.DateTime)
            If .WCCOMP.Trim.Equals(String.Empty) Then
                myParams(49).Value = DBNull.Value
            Else
                myParams(49).Value = DateTime.Parse(.WCCOMP, myDTFI)
            End If

            myParams(50) = New SqlParameter("@WCCompCard", SqlDbType.Char, 1)
            myParams(50).Value = .WCCompCard

            myParams(51) = New SqlParameter("@WCCOS", SqlDbType.DateTime)
            If .WCCOS.Trim.Equals(String.Empty) Then
                myParams(51).Value = DBNull.Value
            Else
                myParams(51).Value = DateTime.Parse(.WCCOS, myDTFI)
            End If

            myParams(52) = New SqlParameter("@WCDATEREC", SqlDbType.DateTime)
            If .WCDateRec.Trim.Equals(String.Empty) Then
                myParams(52).Value = DBNull.Value
            Else
                myParams(52).Value = DateTime.Parse(.WCDateRec, myDTFI)
            End If

            myParams(53) = New SqlParameter("@WCDESCDOC", SqlDbType.VarChar, 100)
            myParams(53).Value = .WCDescDoc

            myParams(54) = New SqlParameter("@WCFINALINV", SqlDbType.Char, 1)
            myParams(54).Value = .WCFinalInv

            myParams(55) = New SqlParameter("@WCGRANT", SqlDbType.Decimal)
            If .WCGrant.Trim.Equals(String.Empty) Then
                myParams(55).Value = DBNull.Value
            Else
                myParams(55).Value = .WCGrant
            End If

            myParams(56) = New SqlParameter("@WCHR7", SqlDbType.Char, 1)
            myParams(56).Value = .WCHR7

            myParams(57) = New SqlParameter("@WCNICEIC", SqlDbType.Char, 1)
            myParams(57).Value = .WCNICEIC

            myParams(58) = New SqlParameter("@WCOTHERDOC", SqlDbType.Char, 1)
            myParams(58).Value = .WCOtherDoc

            myParams(59) = New SqlParameter("@WCOVERCOST", SqlDbType.Decimal)
            If .WCOverCost.Trim.Equals(String.Empty) Then
                myParams(59).Value = DBNull.Value
            Else
                myParams(59).Value = .WCOverCost
            End If

            myParams(60) = New SqlParameter("@WCSGRANT", SqlDbType.Decimal)
            If .WCSGrant.Trim.Equals(String.Empty) Then
                myParams(60).Value = DBNull.Value
            Else
                myParams(60).Value = .WCSGrant
            End If

            myParams(61) = New SqlParameter("@WCSNAG", SqlDbType.Char, 1)
            myParams(61).Value = .WCSnag

            myParams(62) = New SqlParameter("@WCSOVERCOST", SqlDbType.Decimal)
            If .WCSOverCost.Trim.Equals(String.Empty) Then
                myParams(62).Value = DBNull.Value
            Else
                myParams(62).Value = .WCSOverCost
            End If

            myParams(63) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
            ' AddedBy and ChangedBy are VarChar 15, so a longer user name is stored as its first
            ' fifteen characters. SaveCoEstimates stamps the same two values onto each estimate.
            myParams(63).Value = .AddedBy

            myParams(64) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            myParams(64).Value = .ChangedBy

            ' Output only: the case ID is created by the procedure, and its size of 6 matches
            ' every other @CASEID in this class.
            myParams(65) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            myParams(65).Direction = ParameterDirection.Output

            myParams(66) = New SqlParameter("@SOURCE", SqlDbType.Char, 1)
            ' strOrigin is sent as @SOURCE here, and again by Update_Case_Stage and
            ' UpdateReminderStatus, so every step of one save carries the same source. Only its
            ' first character is transmitted.
            myParams(66).Value = strOrigin

            myParams(67) = New SqlParameter("@CANCDATE", SqlDbType.DateTime)
            If .Cancdate.Trim.Equals(String.Empty) Then
                myParams(67).Value = DBNull.Value
            Else
                myParams(67).Value = DateTime.Parse(.Cancdate, myDTFI)
            End If

            myParams(68) = New SqlParameter("@GO", SqlDbType.Char, 2)
            If .GrantOfficeId.Trim.Equals(String.Empty) Then
                myParams(68).Value = DBNull.Value
            Else
                ' Only the GO value is trimmed before sending, so a code read back with padding
                ' and then saved is not stored with the extra spaces.
                myParams(68).Value = .GrantOfficeId.Trim()
            End If
        End With

        ' If Open fails, the exception leaves the method before the Try, so no rollback runs and
        ' strErrorMsg is not set.
        sqlConn = New SqlConnection(strConect)
        sqlConn.Open()
        ' BeginTransaction ties sqlTran to sqlConn. Each SqlHelper call below receives the
        ' transaction and takes its connection from it, so no step opens a second connection.
        sqlTran = sqlConn.BeginTransaction()

        Try
            ' If the insert fails, nothing else runs. Control goes straight to the Catch and the
            ' rollback, and prmCase.CaseID is left as it was.
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
            ' The insert procedure generates the case ID. It has to be copied onto prmCase here,
            ' before the stage, estimate and reminder steps, because all three send
            ' prmCase.CaseID. After a later rollback the object still holds this ID although no
            ' row exists.
            prmCase.CaseID = myParams(65).Value
            ' Stage must run before UpdateReminderStatus. It writes prmCase.Stage from its output
            ' parameter, and the reminder procedure sends that stage.
            Update_Case_Stage(prmCase, strOrigin, sqlTran)
            ' SaveCoEstimates parses the estimate dates inside this Try, unlike the case dates
            ' above. A malformed estimate date therefore rolls back the new case and returns False
            ' with the FormatException message, instead of throwing to the caller.
            SaveCoEstimates(prmCase, sqlTran)
            ' Reminders are written only for a case flagged "1" that is neither cancelled nor
            ' closed. And evaluates both sides, which here only reads strings.
            If prmCase.Reminder = "1" And Not (prmCase.Status = STATUS_CANCELLED Or prmCase.Status = STATUS_CLOSED) Then
                UpdateReminderStatus(prmCase, strOrigin, sqlTran)
            End If
            ' The case insert, stage update, estimate inserts and reminder update all share
            ' sqlTran, so they commit together. A failure in any of them rolls back the whole
            ' case, and the method returns False with the message in strErrorMsg.
            sqlTran.Commit()
            bolSuccess = True
        Catch ex As Exception
            ' If Rollback itself throws, that exception leaves the method in place of the first
            ' error and strErrorMsg is not set. Finally still runs before it propagates.
            sqlTran.Rollback()
            bolSuccess = False
            strErrorMsg = ex.Message
        Finally
            ' The connection is closed whether the transaction committed or rolled back.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and lets errors propagate, so the caller's catch
    ''' performs the rollback.
    ''' </summary>
    Private Sub Update_Case_Stage(ByRef prmCase As EC_Case, ByVal strOrigin As String, ByVal sqlTran As SqlTransaction)
        Const strSP As String = "SP_CAMS_SET_UPDATE_CASE_STAGE"
        ' The bound 11 gives twelve parameters: the case ID, eight tracked dates, the source, the
        ' user, and the @STAGE output at index 11.
        Dim myParams(11) As SqlParameter
        With prmCase
            myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            ' In SaveCase this ID has just been filled from the insert output. In UpdateCase it is
            ' the ID of the case being updated.
            myParams(0).Value = prmCase.CaseID

            myParams(1) = New SqlParameter("@OGCCONTACT", SqlDbType.DateTime)
            If .OGCContact.Trim.Equals(String.Empty) Then
                myParams(1).Value = DBNull.Value
            Else
                ' The caller already parsed these same properties when it built its own
                ' parameters. In both save paths these Parse calls therefore do not fail unless
                ' prmCase changes in between.
                myParams(1).Value = DateTime.Parse(.OGCContact, myDTFI)
            End If

            myParams(2) = New SqlParameter("@OGREFSCHE", SqlDbType.DateTime)
            If .OGRefSche.Trim.Equals(String.Empty) Then
                myParams(2).Value = DBNull.Value
            Else
                myParams(2).Value = DateTime.Parse(.OGRefSche, myDTFI)
            End If

            myParams(3) = New SqlParameter("@APPDATE", SqlDbType.DateTime)
            If .AppDate.Trim.Equals(String.Empty) Then
                myParams(3).Value = DBNull.Value
            Else
                myParams(3).Value = DateTime.Parse(.AppDate, myDTFI)
            End If

            myParams(4) = New SqlParameter("@APPAPROVAL", SqlDbType.DateTime)
            If .AppAproval.Trim.Equals(String.Empty) Then
                myParams(4).Value = DBNull.Value
            Else
                myParams(4).Value = DateTime.Parse(.AppAproval, myDTFI)
            End If

            myParams(5) = New SqlParameter("@APPSL21", SqlDbType.DateTime)
            If .AppSL21.Trim.Equals(String.Empty) Then
                myParams(5).Value = DBNull.Value
            Else
                myParams(5).Value = DateTime.Parse(.AppSL21, myDTFI)
            End If

            myParams(6) = New SqlParameter("@SL21ONSITE", SqlDbType.DateTime)
            If .SL21OnSite.Trim.Equals(String.Empty) Then
                myParams(6).Value = DBNull.Value
            Else
                myParams(6).Value = DateTime.Parse(.SL21OnSite, myDTFI)
            End If

            myParams(7) = New SqlParameter("@WCCOS", SqlDbType.DateTime)
            If .WCCOS.Trim.Equals(String.Empty) Then
                myParams(7).Value = DBNull.Value
            Else
                myParams(7).Value = DateTime.Parse(.WCCOS, myDTFI)
            End If

            myParams(8) = New SqlParameter("@WCCOMP", SqlDbType.DateTime)
            If .WCCOMP.Trim.Equals(String.Empty) Then
                myParams(8).Value = DBNull.Value
            Else
                myParams(8).Value = DateTime.Parse(.WCCOMP, myDTFI)
            End If

            myParams(9) = New SqlParameter("@SOURCE", SqlDbType.Char, 1)
            myParams(9).Value = strOrigin

            myParams(10) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            myParams(10).Value = prmCase.ChangedBy

            myParams(11) = New SqlParameter("@STAGE", SqlDbType.VarChar, 6)
            myParams(11).Direction = ParameterDirection.Output
        End With

        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
            ' The procedure decides the stage from the dates sent and returns it. The output has
            ' size 6, matching STAGE, because an output string parameter needs a size to receive
            ' its value.
            prmCase.Stage = myParams(11).Value
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs inside the caller's transaction. It sends the stage already set by Update_Case_Stage,
    ''' together with the tracked dates, so the procedure can recalculate reminders.
    ''' </summary>
    Private Sub UpdateReminderStatus(ByRef prmCase As EC_Case, ByVal strOrigin As String, ByVal sqlTran As SqlTransaction)
        Const strSP As String = "SP_CAMS_SET_UPDATE_REMINDERS_STATUS"
        ' The bound 26 gives 27 parameters: case ID, stage, status, the two grant types, twenty
        ' tracked dates, source and user. APPDATE, APPSL21, SL21ONSITE, SL21CONFASSIG, WCDATEREC
        ' and CANCDATE are not sent to this procedure.
        Dim myParams(26) As SqlParameter
        With prmCase

            myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            myParams(0).Value = prmCase.CaseID

            myParams(1) = New SqlParameter("@STAGE", SqlDbType.VarChar, 6)
            ' Stage is read at call time, so it is the value Update_Case_Stage has just written to
            ' prmCase within this transaction.
            myParams(1).Value = .Stage

            myParams(2) = New SqlParameter("@STATUS", SqlDbType.VarChar, 2)
            ' Callers reach this method only when Status is not cancelled, and when called from
            ' SaveCase, also not closed.
            myParams(2).Value = .Status

            myParams(3) = New SqlParameter("@GRANTTYPEID", SqlDbType.Char, 3)
            If .GrantTypeId.Trim.Equals(String.Empty) Then
                myParams(3).Value = DBNull.Value
            Else
                myParams(3).Value = .GrantTypeId
            End If

            myParams(4) = New SqlParameter("@OGSGRANTTYPEID", SqlDbType.Char, 3)
            If .OGSGrantTypeId.Trim.Equals(String.Empty) Then
                myParams(4).Value = DBNull.Value
            Else
                myParams(4).Value = .OGSGrantTypeId
            End If

            myParams(5) = New SqlParameter("@OGCCONTACT", SqlDbType.DateTime)
            If .OGCContact.Trim.Equals(String.Empty) Then
                myParams(5).Value = DBNull.Value
            Else
                myParams(5).Value = DateTime.Parse(.OGCContact, myDTFI)
            End If

            myParams(6) = New SqlParameter("@OGREFSCHE", SqlDbType.DateTime)
            If .OGRefSche.Trim.Equals(String.Empty) Then
                myParams(6).Value = DBNull.Value
            Else
                myParams(6).Value = DateTime.Parse(.OGRefSche, myDTFI)
            End If

            myParams(7) = New SqlParameter("@OGCVISITED", SqlDbType.DateTime)
            If .OGCVisited.Trim.Equals(String.Empty) Then
                myParams(7).Value = DBNull.Value
            Else
                myParams(7).Value = DateTime.Parse(.OGCVisited, myDTFI)
            End If

            myParams(8) = New SqlParameter("@OGAMDSCHE", SqlDbType.DateTime)
            If .OGAmdSche.Trim.Equals(String.Empty) Then
                myParams(8).Value = DBNull.Value
            Else
                myParams(8).Value = DateTime.Parse(.OGAmdSche, myDTFI)
            End If

            myParams(9) = New SqlParameter("@WCCOS", SqlDbType.DateTime)
            If .WCCOS.Trim.Equals(String.Empty) Then
                myParams(9).Value = DBNull.Value
            Else
                myParams(9).Value = DateTime.Parse(.WCCOS, myDTFI)
            End If

            myParams(10) = New SqlParameter("@WCCOMP", SqlDbType.DateTime)
            If .WCCOMP.Trim.Equals(String.Empty) Then
                myParams(10).Value = DBNull.Value
            Else
                myParams(10).Value = DateTime.Parse(.WCCOMP, myDTFI)
            End If

            myParams(11) = New SqlParameter("@CDLANDREQ", SqlDbType.DateTime)
            If .CDLandReq.Trim.Equals(String.Empty) Then
                myParams(11).Value = DBNull.Value
            Else
                myParams(11).Value = DateTime.Parse(.CDLandReq, myDTFI)
            End If

            myParams(12) = New SqlParameter("@CDLANDREC", SqlDbType.DateTime)
            If .CDLandRec.Trim.Equals(String.Empty) Then
                myParams(12).Value = DBNull.Value
            Else
                myParams(12).Value = DateTime.Parse(.CDLandRec, myDTFI)
            End If

            myParams(13) = New SqlParameter("@CDMORTREQ", SqlDbType.DateTime)
            If .CDMortReq.Trim.Equals(String.Empty) Then
                myParams(13).Value = DBNull.Value
            Else
                myParams(13).Value = DateTime.Parse(.CDMortReq, myDTFI)
            End If

            myParams(14) = New SqlParameter("@CDMORTREC", SqlDbType.DateTime)
            If .CDMortRec.Trim.Equals(String.Empty) Then
                myParams(14).Value = DBNull.Value
            Else
                myParams(14).Value = DateTime.Parse(.CDMortRec, myDTFI)
            End If

            myParams(15) = New SqlParameter("@APPSL20REQ", SqlDbType.DateTime)
            If .AppSL20Req.Trim.Equals(String.Empty) Then
                myParams(15).Value = DBNull.Value
            Else
                myParams(15).Value = DateTime.Parse(.AppSL20Req, myDTFI)
            End If

            myParams(16) = New SqlParameter("@APPSL20REC", SqlDbType.DateTime)
            If .AppSL20Rec.Trim.Equals(String.Empty) Then
                myParams(16).Value = DBNull.Value
            Else
                myParams(16).Value = DateTime.Parse(.AppSL20Rec, myDTFI)
            End If

            myParams(17) = New SqlParameter("@APPAPROVAL", SqlDbType.DateTime)
            If .AppAproval.Trim.Equals(String.Empty) Then
                myParams(17).Value = DBNull.Value
            Else
                myParams(17).Value = DateTime.Parse(.AppAproval, myDTFI)
            End If

            myParams(18) = New SqlParameter("@APPREVSCH", SqlDbType.DateTime)
            If .AppRevSch.Trim.Equals(String.Empty) Then
                myParams(18).Value = DBNull.Value
            Else
                myParams(18).Value = DateTime.Parse(.AppRevSch, myDTFI)
            End If

            myParams(19) = New SqlParameter("@ARCHSPREQ", SqlDbType.DateTime)
            If .ArchSPReq.Trim.Equals(String.Empty) Then
                myParams(19).Value = DBNull.Value
            Else
                myParams(19).Value = DateTime.Parse(.ArchSPReq, myDTFI)
            End If

            myParams(20) = New SqlParameter("@ARCHSPREC", SqlDbType.DateTime)
            If .ArchSPRec.Trim.Equals(String.Empty) Then
                myParams(20).Value = DBNull.Value
            Else
                myParams(20).Value = DateTime.Parse(.ArchSPRec, myDTFI)
            End If

            myParams(21) = New SqlParameter("@ARCHWDREQ", SqlDbType.DateTime)
            If .ArchWDReq.Trim.Equals(String.Empty) Then
                myParams(21).Value = DBNull.Value
            Else
                myParams(21).Value = DateTime.Parse(.ArchWDReq, myDTFI)
            End If

            myParams(22) = New SqlParameter("@ARCHWDREC", SqlDbType.DateTime)
            If .ArchWDRec.Trim.Equals(String.Empty) Then
                myParams(22).Value = DBNull.Value
            Else
                myParams(22).Value = DateTime.Parse(.ArchWDRec, myDTFI)
            End If

            myParams(23) = New SqlParameter("@CDPROOFREQ", SqlDbType.DateTime)
            If .CDProofReq.Trim.Equals(String.Empty) Then
                myParams(23).Value = DBNull.Value
            Else
                myParams(23).Value = DateTime.Parse(.CDProofReq, myDTFI)
            End If

            myParams(24) = New SqlParameter("@CDPROOFREC", SqlDbType.DateTime)
            If .CDProofRec.Trim.Equals(String.Empty) Then
                myParams(24).Value = DBNull.Value
            Else
                myParams(24).Value = DateTime.Parse(.CDProofRec, myDTFI)
            End If

            myParams(25) = New SqlParameter("@SOURCE", SqlDbType.Char, 1)
            myParams(25).Value = strOrigin

            myParams(26) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            myParams(26).Value = prmCase.ChangedBy

        End With

        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row per estimate inside the caller's transaction. The first failure stops the
    ''' loop and propagates, so the caller rolls back every estimate inserted before it.
    ''' </summary>
    Private Sub SaveCoEstimates(ByRef prmCase As EC_Case, ByVal sqlTran As SqlTransaction)
        Const strSP As String = "SP_CAMS_SET_INSERT_CASE_COESTIMATE"
        Dim myParams() As SqlParameter
        ' The array is taken from prmCase as it is at call time. In UpdateCase the delete has
        ' already run, so this array becomes the complete set of estimates for the case.
        Dim myEC_CoEstimates() As EC_CoEstimates = prmCase.CoEstimates

        ' A case with no estimates (Nothing) inserts nothing. Each estimate is stamped with the
        ' case's ChangedBy and AddedBy, not values of its own.
        If Not myEC_CoEstimates Is Nothing Then

            ' Estimates are inserted in array order, one procedure call each. Two estimates for
            ' the same contractor are both sent, and whether that is accepted is for the procedure
            ' to decide.
            For i As Integer = 0 To myEC_CoEstimates.Length - 1
                ' A new set of parameter objects is built for each estimate. The case ID slot uses
                ' prmCase.CaseID, which SaveCase has already filled from the insert output.
                ReDim myParams(6)
                With myEC_CoEstimates(i)
                    myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
                    myParams(0).Value = prmCase.CaseID

                    myParams(1) = New SqlParameter("@CONTRACTORID", SqlDbType.Int)
                    ' ContractorID is sent as held. Estimates loaded by GetCoEstimatesByCase carry
                    ' 0 for a NULL contractor, so such a row is sent back with 0, not NULL.
                    myParams(1).Value = .ContractorID

                    myParams(2) = New SqlParameter("@DATEREC", SqlDbType.DateTime)
                    If .DateRec.Trim.Equals(String.Empty) Then
                        myParams(2).Value = DBNull.Value
                    Else
                        ' These estimate dates are parsed only here, inside the caller's Try. A
                        ' bad date therefore surfaces as a rolled-back save with its message in
                        ' strErrorMsg, not as an exception thrown from SaveCase or UpdateCase.
                        myParams(2).Value = DateTime.Parse(.DateRec, myDTFI)
                    End If

                    myParams(3) = New SqlParameter("@DATEREQ", SqlDbType.DateTime)
                    If .DateReq.Trim.Equals(String.Empty) Then
                        myParams(3).Value = DBNull.Value
                    Else
                        myParams(3).Value = DateTime.Parse(.DateReq, myDTFI)
                    End If

                    myParams(4) = New SqlParameter("@NEWESTIMATE", SqlDbType.Char, 1)
                    myParams(4).Value = .NewEstimate

                    myParams(5) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
                    myParams(5).Value = prmCase.ChangedBy

                    myParams(6) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
                    myParams(6).Value = prmCase.AddedBy
                End With

                Try
                    SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
                Catch ex As Exception
                    Throw ex
                End Try
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Updates an existing case and its estimates in one transaction. Date parse errors throw
    ''' before the connection opens, as in SaveCase.
    ''' </summary>
    Public Function UpdateCase(ByVal prmCase As EC_Case, ByVal strOrigin As String, Optional ByRef strErrorMsg As String = "") As Boolean
        Const strSP As String = "SP_CAMS_SET_UPDATE_CASE"
        ' The bound 67 gives 68 slots. Unlike SaveCase there is no case ID output: CASEID is an
        ' input taken from prmCase, so it must already hold an existing ID.
        Dim myParams(67) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim bolSuccess As Boolean = False
        Dim sqlConn As SqlConnection
        Dim sqlTran As SqlTransaction

        ' Slots 0 to 62 match SaveCase slot for slot. From 63 the layout differs: CASEID is an
        ' input at 63, and there is no @ADDEDBY, so the update procedure never receives AddedBy.
        With prmCase
            myParams(0) = New SqlParameter("@APPAPROVAL", SqlDbType.DateTime)
            If .AppAproval.Trim.Equals(String.Empty) Then
                myParams(0).Value = DBNull.Value
            Else
                myParams(0).Value = DateTime.Parse(.AppAproval, myDTFI)
            End If

            myParams(1) = New SqlParameter("@APPCLIENTPORTION", SqlDbType.Decimal)
            If .AppClientPortion.Trim.Equals(String.Empty) Then
                myParams(1).Value = DBNull.Value
            Else
                myParams(1).Value = .AppClientPortion
            End If

            myParams(2) = New SqlParameter("@APPDATE", SqlDbType.DateTime)
            If .AppDate.Trim.Equals(String.Empty) Then
                myParams(2).Value = DBNull.Value
            Else
                myParams(2).Value = DateTime.Parse(.AppDate, myDTFI)
            End If

            myParams(3) = New SqlParameter("@APPFOLDINT", SqlDbType.Decimal)
            If .AppFoldInt.Trim.Equals(String.Empty) Then
                myParams(3).Value = DBNull.Value
            Else
                myParams(3).Value = .AppFoldInt
            End If

            myParams(4) = New SqlParameter("@APPLIDN", SqlDbType.Char, 9)
            myParams(4).Value = .ApplIDN

            myParams(5) = New SqlParameter("@APPMONEY", SqlDbType.Char, 1)
            myParams(5).Value = .AppMoney

            myParams(6) = New SqlParameter("@APPMONEYDESC", SqlDbType.VarChar, 70)
            myParams(6).Value = .AppMoneyDesc

            myParams(7) = New SqlParameter("@APPREVSCH", SqlDbType.DateTime)
            If .AppRevSch.Trim.Equals(String.Empty) Then
                myParams(7).Value = DBNull.Value
            Else
                myParams(7).Value = DateTime.Parse(.AppRevSch, myDTFI)
            End If

            myParams(8) = New SqlParameter("@APPSL20A", SqlDbType.Char, 1)
            myParams(8).Value = .AppSL20A

            myParams(9) = New SqlParameter("@APPSL20B", SqlDbType.Char, 1)
            myParams(9).Value = .AppSl20B

            myParams(10) = New SqlParameter("@APPSL20C", SqlDbType.Char, 1)
            myParams(10).Value = .AppSL20C

            myParams(11) = New SqlParameter("@APPSL20REC", SqlDbType.DateTime)
            If .AppSL20Rec.Trim.Equals(String.Empty) Then
                myParams(11).Value = DBNull.Value
            Else
                myParams(11).Value = DateTime.Parse(.AppSL20Rec, myDTFI)
            End If

            myParams(12) = New SqlParameter("@APPSL20REQ", SqlDbType.DateTime)
            If .AppSL20Req.Trim.Equals(String.Empty) Then
                myParams(12).Value = DBNull.Value
            Else
                myParams(12).Value = DateTime.Parse(.AppSL20Req, myDTFI)
            End If

            myParams(13) = New SqlParameter("@APPSL21", SqlDbType.DateTime)
            If .AppSL21.Trim.Equals(String.Empty) Then
                myParams(13).Value = DBNull.Value
            Else
                myParams(13).Value = DateTime.Parse(.AppSL21, myDTFI)
            End If

            myParams(14) = New SqlParameter("@ARCHBCONTROL", SqlDbType.Char, 1)
            myParams(14).Value = .ArchBControl

            myParams(15) = New SqlParameter("@ARCHSPREC", SqlDbType.DateTime)
            If .ArchSPRec.Trim.Equals(String.Empty) Then
                myParams(15).Value = DBNull.Value
            Else
                myParams(15).Value = DateTime.Parse(.ArchSPRec, myDTFI)
            End If

            myParams(16) = New SqlParameter("@ARCHSPREQ", SqlDbType.DateTime)
            If .ArchSPReq.Trim.Equals(String.Empty) Then
                myParams(16).Value = DBNull.Value
            Else
                myParams(16).Value = DateTime.Parse(.ArchSPReq, myDTFI)
            End If

            myParams(17) = New SqlParameter("@ARCHWDREC", SqlDbType.DateTime)
            If .ArchWDRec.Trim.Equals(String.Empty) Then
                myParams(17).Value = DBNull.Value
            Else
                myParams(17).Value = DateTime.Parse(.ArchWDRec, myDTFI)
            End If

            myParams(18) = New SqlParameter("@ARCHWDREQ", SqlDbType.DateTime)
            If .ArchWDReq.Trim.Equals(String.Empty) Then
                myParams(18).Value = DBNull.Value
            Else
                myParams(18).Value = DateTime.Parse(.ArchWDReq, myDTFI)
            End If

            myParams(19) = New SqlParameter("@CDLandCons", SqlDbType.Char, 1)
            myParams(19).Value = .CDLandCons

            myParams(20) = New SqlParameter("@CDLANDREC", SqlDbType.DateTime)
            If .CDLandRec.Trim.Equals(String.Empty) Then
                myParams(20).Value = DBNull.Value
            Else
                myParams(20).Value = DateTime.Parse(.CDLandRec, myDTFI)
            End If

            myParams(21) = New SqlParameter("@CDLANDREQ", SqlDbType.DateTime)
            If .CDLandReq.Trim.Equals(String.Empty) Then
                myParams(21).Value = DBNull.Value
            Else
                myParams(21).Value = DateTime.Parse(.CDLandReq, myDTFI)
            End If

            myParams(22) = New SqlParameter("@CDMORTCONS", SqlDbType.Char, 1)
            myParams(22).Value = .CDMortCons

            myParams(23) = New SqlParameter("@CDMORTREC", SqlDbType.DateTime)
            If .CDMortRec.Trim.Equals(String.Empty) Then
                myParams(23).Value = DBNull.Value
            Else
                myParams(23).Value = DateTime.Parse(.CDMortRec, myDTFI)
            End If

            myParams(24) = New SqlParameter("@CDMORTREQ", SqlDbType.DateTime)
            If .CDMortReq.Trim.Equals(String.Empty) Then
                myParams(24).Value = DBNull.Value
            Else
                myParams(24).Value = DateTime.Parse(.CDMortReq, myDTFI)
            End If

            myParams(25) = New SqlParameter("@CDPROOF", SqlDbType.Char, 1)
            myParams(25).Value = .CDProof

            myParams(26) = New SqlParameter("@CDPROOFREC", SqlDbType.DateTime)
            If .CDProofRec.Trim.Equals(String.Empty) Then
                myParams(26).Value = DBNull.Value
            Else
                myParams(26).Value = DateTime.Parse(.CDProofRec, myDTFI)
            End If

            myParams(27) = New SqlParameter("@CDPROOFREQ", SqlDbType.DateTime)
            If .CDProofReq.Trim.Equals(String.Empty) Then
                myParams(27).Value = DBNull.Value
            Else
                myParams(27).Value = DateTime.Parse(.CDProofReq, myDTFI)
            End If

            myParams(28) = New SqlParameter("@COMMENTS", SqlDbType.Text)
            If .Comments.Trim.Equals(String.Empty) Then
                myParams(28).Value = DBNull.Value
            Else
                myParams(28).Value = .Comments
            End If

            myParams(29) = New SqlParameter("@CONTRACTORID", SqlDbType.Int)
            If .ContractorId.Trim.Equals(String.Empty) Then
                myParams(29).Value = DBNull.Value
            Else
                myParams(29).Value = .ContractorId
            End If

            myParams(30) = New SqlParameter("@GRANTTYPEID", SqlDbType.Char, 3)
            If .GrantTypeId.Trim.Equals(String.Empty) Then
                myParams(30).Value = DBNull.Value
            Else
                myParams(30).Value = .GrantTypeId
            End If

            myParams(31) = New SqlParameter("@HA", SqlDbType.Int)
            If .HA.Trim.Equals(String.Empty) Then
                myParams(31).Value = DBNull.Value
            Else
                myParams(31).Value = .HA
            End If

            myParams(32) = New SqlParameter("@OGAMDSCHE", SqlDbType.DateTime)
            If .OGAmdSche.Trim.Equals(String.Empty) Then
                myParams(32).Value = DBNull.Value
            Else
                myParams(32).Value = DateTime.Parse(.OGAmdSche, myDTFI)
            End If

            myParams(33) = New SqlParameter("@OGCCONTACT", SqlDbType.DateTime)
            If .OGCContact.Trim.Equals(String.Empty) Then
                myParams(33).Value = DBNull.Value
            Else
                myParams(33).Value = DateTime.Parse(.OGCContact, myDTFI)
            End If

            myParams(34) = New SqlParameter("@OGCVISITED", SqlDbType.DateTime)
            If .OGCVisited.Trim.Equals(String.Empty) Then
                myParams(34).Value = DBNull.Value
            Else
                myParams(34).Value = DateTime.Parse(.OGCVisited, myDTFI)
            End If

            myParams(35) = New SqlParameter("@OGREFNUM", SqlDbType.VarChar, 10)
            myParams(35).Value = .OGRefNum

            myParams(36) = New SqlParameter("@OGREFSCHE", SqlDbType.DateTime)
            If .OGRefSche.Trim.Equals(String.Empty) Then
                myParams(36).Value = DBNull.Value
            Else
                myParams(36).Value = DateTime.Parse(.OGRefSche, myDTFI)
            End If

            myParams(37) = New SqlParameter("@OGSGRANTTYPEID", SqlDbType.Char, 3)
            If .OGSGrantTypeId.Trim.Equals(String.Empty) Then
                myParams(37).Value = DBNull.Value
            Else
                myParams(37).Value = .OGSGrantTypeId
            End If

            myParams(38) = New SqlParameter("@OGSIMULT", SqlDbType.Char, 1)
            myParams(38).Value = .OGSimult

            myParams(39) = New SqlParameter("@OGSREFNUM", SqlDbType.VarChar, 10)
            myParams(39).Value = .OGSRefNum

            myParams(40) = New SqlParameter("@PROFESSIONALID", SqlDbType.Int)
            If .ProfessionalId.Trim.Equals(String.Empty) Then
                myParams(40).Value = DBNull.Value
            Else
                myParams(40).Value = .ProfessionalId
            End If

            myParams(41) = New SqlParameter("@REASONID", SqlDbType.Char, 2)
            If .ReasonId.Trim().Equals(String.Empty) Then
                myParams(41).Value = DBNull.Value
            Else
                myParams(41).Value = .ReasonId
            End If

            myParams(42) = New SqlParameter("@REMINDER", SqlDbType.Char, 1)
            myParams(42).Value = .Reminder

            myParams(43) = New SqlParameter("@SL21CONFASSIG", SqlDbType.DateTime)
            If .SL21ConfAssig.Trim.Equals(String.Empty) Then
                myParams(43).Value = DBNull.Value
            Else
                myParams(43).Value = DateTime.Parse(.SL21ConfAssig, myDTFI)
            End If

            myParams(44) = New SqlParameter("@SL21ONSITE", SqlDbType.DateTime)
            If .SL21OnSite.Trim.Equals(String.Empty) Then
                myParams(44).Value = DBNull.Value
            Else
                myParams(44).Value = DateTime.Parse(.SL21OnSite, myDTFI)
            End If

            myParams(45) = New SqlParameter("@STATUS", SqlDbType.VarChar, 2)
            myParams(45).Value = .Status

            myParams(46) = New SqlParameter("@TA", SqlDbType.Int)
            If .TA.Trim.Equals(String.Empty) Then
                myParams(46).Value = DBNull.Value
            Else
                myParams(46).Value = .TA
            End If

            myParams(47) = New SqlParameter("@WCBCONTROL", SqlDbType.Char, 1)
            myParams(47).Value = .WCBControl

            myParams(48) = New SqlParameter("@WCCOMMCARD", SqlDbType.Char, 1)
            myParams(48).Value = .WCCommCard

            myParams(49) = New SqlParameter("@WCCOMP", SqlDbType.DateTime)
            If .WCCOMP.Trim.Equals(String.Empty) Then
                myParams(49).Value = DBNull.Value
            Else
                myParams(49).Value = DateTime.Parse(.WCCOMP, myDTFI)
            End If

            myParams(50) = New SqlParameter("@WCCompCard", SqlDbType.Char, 1)
            myParams(50).Value = .WCCompCard

            myParams(51) = New SqlParameter("@WCCOS", SqlDbType.DateTime)
            If .WCCOS.Trim.Equals(String.Empty) Then
                myParams(51).Value = DBNull.Value
            Else
                myParams(51).Value = DateTime.Parse(.WCCOS, myDTFI)
            End If

            myParams(52) = New SqlParameter("@WCDATEREC", SqlDbType.DateTime)
            If .WCDateRec.Trim.Equals(String.Empty) Then
                myParams(52).Value = DBNull.Value
            Else
                myParams(52).Value = DateTime.Parse(.WCDateRec, myDTFI)
            End If

            myParams(53) = New SqlParameter("@WCDESCDOC", SqlDbType.VarChar, 100)
            myParams(53).Value = .WCDescDoc

            myParams(54) = New SqlParameter("@WCFINALINV", SqlDbType.Char, 1)
            myParams(54).Value = .WCFinalInv

            myParams(55) = New SqlParameter("@WCGRANT", SqlDbType.Decimal)
            If .WCGrant.Trim.Equals(String.Empty) Then
                myParams(55).Value = DBNull.Value
            Else
                myParams(55).Value = .WCGrant
            End If

            myParams(56) = New SqlParameter("@WCHR7", SqlDbType.Char, 1)
            myParams(56).Value = .WCHR7

            myParams(57) = New SqlParameter("@WCNICEIC", SqlDbType.Char, 1)
            myParams(57).Value = .WCNICEIC

            myParams(58) = New SqlParameter("@WCOTHERDOC", SqlDbType.Char, 1)
            myParams(58).Value = .WCOtherDoc

            myParams(59) = New SqlParameter("@WCOVERCOST", SqlDbType.Decimal)
            If .WCOverCost.Trim.Equals(String.Empty) Then
                myParams(59).Value = DBNull.Value
            Else
                myParams(59).Value = .WCOverCost
            End If

            myParams(60) = New SqlParameter("@WCSGRANT", SqlDbType.Decimal)
            If .WCSGrant.Trim.Equals(String.Empty) Then
                myParams(60).Value = DBNull.Value
            Else
                myParams(60).Value = .WCSGrant
            End If

            myParams(61) = New SqlParameter("@WCSNAG", SqlDbType.Char, 1)
            myParams(61).Value = .WCSnag

            myParams(62) = New SqlParameter("@WCSOVERCOST", SqlDbType.Decimal)
            If .WCSOverCost.Trim.Equals(String.Empty) Then
                myParams(62).Value = DBNull.Value
            Else
                myParams(62).Value = .WCSOverCost
            End If

            myParams(63) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            ' CaseID is sent untrimmed as Char 6. The same value keys the stage, estimate delete,
            ' estimate insert and reminder calls that follow.
            myParams(63).Value = .CaseID

            myParams(64) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            myParams(64).Value = .ChangedBy

            myParams(65) = New SqlParameter("@SOURCE", SqlDbType.Char, 1)
            myParams(65).Value = strOrigin

            myParams(66) = New SqlParameter("@CANCDATE", SqlDbType.DateTime)
            If .Cancdate.Trim.Equals(String.Empty) Then
                myParams(66).Value = DBNull.Value
            Else
                myParams(66).Value = DateTime.Parse(.Cancdate, myDTFI)
            End If

            myParams(67) = New SqlParameter("@GO", SqlDbType.Char, 2)
            If .GrantOfficeId.Trim.Equals(String.Empty) Then
                myParams(67).Value = DBNull.Value
            Else
                myParams(67).Value = .GrantOfficeId.Trim()
            End If
        End With

        sqlConn = New SqlConnection(strConect)
        sqlConn.Open()
        sqlTran = sqlConn.BeginTransaction()

        Try
            ' The case update runs before the other steps. All steps share sqlTran, so any later
            ' procedure that reads the case row within this transaction sees the updated values.
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
            ' The stage is recalculated on every update, not only when a date has changed, and
            ' prmCase.Stage is overwritten with the result.
            Update_Case_Stage(prmCase, strOrigin, sqlTran)
            ' Estimates are replaced, not merged: every estimate row for the case is deleted and
            ' the current CoEstimates array is inserted again. If CoEstimates is Nothing, the case
            ' ends up with no estimates. The delete must come before the insert or the rows would
            ' be doubled.
            DeleteCoEstimates(prmCase, sqlTran)
            SaveCoEstimates(prmCase, sqlTran)
            ' Reminders are refreshed only when Reminder is "1" and the status is not cancelled.
            ' Unlike SaveCase, a closed case is still refreshed here.
            If prmCase.Reminder = "1" And prmCase.Status <> STATUS_CANCELLED Then
                UpdateReminderStatus(prmCase, strOrigin, sqlTran)
            End If
            sqlTran.Commit()
            bolSuccess = True
        Catch ex As Exception
            sqlTran.Rollback()
            bolSuccess = False
            ' As in SaveCase, strErrorMsg is written only on failure. On success it keeps whatever
            ' the caller passed in.
            strErrorMsg = ex.Message
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Removes every estimate of the case, keyed only by case ID. It must run before
    ''' SaveCoEstimates in UpdateCase.
    ''' </summary>
    Private Sub DeleteCoEstimates(ByVal prmCase As EC_Case, ByVal sqlTran As SqlTransaction)
        ' The delete runs inside the caller's transaction, so a later failure in UpdateCase
        ' restores the deleted estimate rows on rollback.
        Const strSP As String = "SP_CAMS_SET_DELETE_CASE_COESTIMATES"
        Dim myParams(0) As SqlParameter

        myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
        myParams(0).Value = prmCase.CaseID

        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the procedure leaves the total NULL. The call is not wrapped, so database
    ''' errors reach the caller.
    ''' </summary>
    Public Function GetNumberCases(ByVal AccessGroup As String, ByVal Status As String, Optional ByVal UserId As Integer = 0) As Integer
        Const strSP As String = "SP_CAMS_GET_NUMBER_CASES"
        ' The bound 3 gives four parameters: three inputs and @Total as the output at index 3.
        Dim myParams(3) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")

        myParams(0) = New SqlParameter("@UserId", SqlDbType.Int)
        ' When UserId is omitted it defaults to 0, and 0 is sent as a real value, not as NULL.
        myParams(0).Value = UserId

        myParams(1) = New SqlParameter("@AccessGroup", SqlDbType.Char, 2)
        myParams(1).Value = AccessGroup

        myParams(2) = New SqlParameter("@Status", SqlDbType.VarChar, 2)
        myParams(2).Value = Status

        myParams(3) = New SqlParameter("@Total", SqlDbType.Int)
        myParams(3).Direction = ParameterDirection.Output

        ' This call uses the connection-string overload, with no transaction and no Try. The
        ' output is valid only after it returns.
        SqlHelper.ExecuteNonQuery(strConect, CommandType.StoredProcedure, strSP, myParams)

        If myParams(3).Value Is DBNull.Value Then
            Return 0
        Else
            ' A DBNull total was handled above, so 0 comes back both when the count is zero and
            ' when the total is NULL.
            Return CInt(myParams(3).Value)
        End If
    End Function

    ''' <summary>
    ''' A single procedure in its own transaction. On failure it returns False with the message in
    ''' strErrorMsg instead of throwing.
    ''' </summary>
    Public Function DeleteCase(ByVal prmCase As EC_Case, Optional ByRef strErrorMsg As String = "") As Boolean
        Const strSP As String = "SP_CAMS_SET_DELETE_CASE"
        ' Two inputs: the case ID, and the user recorded as making the change.
        Dim myParams(1) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim bolSuccess As Boolean = False
        Dim sqlConn As SqlConnection
        Dim sqlTran As SqlTransaction

        With prmCase
            myParams(0) = New SqlParameter("@CASEID", SqlDbType.Char, 6)
            myParams(0).Value = .CaseID

            myParams(1) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            myParams(1).Value = .ChangedBy
        End With

        sqlConn = New SqlConnection(strConect)
        ' Open and BeginTransaction sit outside the Try, so a connection failure throws to the
        ' caller instead of returning False.
        sqlConn.Open()
        sqlTran = sqlConn.BeginTransaction()

        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
            sqlTran.Commit()
            bolSuccess = True
        Catch ex As Exception
            sqlTran.Rollback()
            bolSuccess = False
            strErrorMsg = ex.Message
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Sends the whole import batch as XML text in one procedure call and one transaction. Empty
    ''' strings are sent as NULL.
    ''' </summary>
    Public Function ImportCases(ByVal sCasesXML As String, ByVal AccessGroup As String, ByVal UserId As Integer, ByVal UserLogin As String, ByVal sFileName As String, ByVal nNumCases As Integer, ByVal nInvalidFormat As Integer, Optional ByRef strErrorMsg As String = "") As Boolean
        ' The procedure runs inside a transaction that is committed, and it returns a new log ID
        ' through @LOGIMPORTID, so this method is treated as a write.
        Const strSP As String = "SP_CAMS_GET_CASES_TO_IMPORT"
        Dim myParams(7) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim bolSuccess As Boolean = False
        Dim sqlConn As SqlConnection
        Dim sqlTran As SqlTransaction

        ' sCasesXML, AccessGroup, UserLogin and sFileName must not be Nothing, since .Equals is
        ' called on each. Unlike the methods above, no Trim is applied, so a value made of spaces
        ' is sent as given, not as NULL.
        myParams(0) = New SqlParameter("@CasesXML", SqlDbType.Text)
        If sCasesXML.Equals(String.Empty) Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = sCasesXML
        End If

        ' These Char and VarChar parameters have no Size. For input values SqlClient sizes the
        ' parameter from the value, so nothing is cut here, unlike the sized parameters elsewhere
        ' in this class.
        myParams(1) = New SqlParameter("@ACCESSGROUP", SqlDbType.Char)
        If AccessGroup.Equals(String.Empty) Then
            myParams(1).Value = DBNull.Value
        Else
            myParams(1).Value = AccessGroup
        End If

        myParams(2) = New SqlParameter("@USERID", SqlDbType.Int)
        If UserId.Equals(String.Empty) Then
            myParams(2).Value = DBNull.Value
        Else
            myParams(2).Value = UserId
        End If

        myParams(3) = New SqlParameter("@USERLOGIN", SqlDbType.VarChar)
        If UserLogin.Equals(String.Empty) Then
            myParams(3).Value = DBNull.Value
        Else
            myParams(3).Value = UserLogin
        End If

        myParams(4) = New SqlParameter("@FILENAME", SqlDbType.VarChar)
        If sFileName.Equals(String.Empty) Then
            myParams(4).Value = DBNull.Value
        Else
            myParams(4).Value = sFileName
        End If

        myParams(5) = New SqlParameter("@NUMCASES", SqlDbType.Int)
        If nNumCases.Equals(String.Empty) Then
            myParams(5).Value = DBNull.Value
        Else
            myParams(5).Value = nNumCases
        End If

        myParams(6) = New SqlParameter("@NUMINVFORMAT", SqlDbType.Int)
        If nInvalidFormat.Equals(String.Empty) Then
            myParams(6).Value = DBNull.Value
        Else
            myParams(6).Value = nInvalidFormat
        End If

        ' The output is filled when ExecuteNonQuery returns, so reading it after Commit still sees
        ' the new log ID.
        myParams(7) = New SqlParameter("@LOGIMPORTID", SqlDbType.Int)
        myParams(7).Direction = ParameterDirection.Output

        sqlConn = New SqlConnection(strConect)
        sqlConn.Open()
        ' As in DeleteCase, Open and BeginTransaction run before the Try, so a failure there
        ' throws instead of setting strErrorMsg.
        sqlTran = sqlConn.BeginTransaction()

        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSP, myParams)
            sqlTran.Commit()
            bolSuccess = True

            ' If the output is DBNull on success, strErrorMsg keeps the caller's value, so a True
            ' result alone does not prove it holds a log ID. A returned ID of 57 arrives as the
            ' text 57, which callers convert back to Integer before calling GetLogImport.
            If Not myParams(7).Value Is DBNull.Value Then
                ' On success strErrorMsg is not an error text. It carries the new import log ID
                ' produced by the procedure, which callers pass to GetLogImport, GetSummaryImport,
                ' GetErrorImport or GetDetailErrorsImport. On failure it carries the exception
                ' message instead.
                strErrorMsg = myParams(7).Value
            End If

        Catch ex As Exception
            sqlTran.Rollback()
            bolSuccess = False
            strErrorMsg = ex.Message
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Fetches the message recorded for one import log. It returns an empty string when the message
    ''' is NULL and also when the call fails.
    ''' </summary>
    Public Function GetLogImport(ByVal nLogImportId As Integer) As String
        Const strSP As String = "SP_CAMS_GET_LOG_IMPORT"
        ' The bound 1 gives two parameters: the log ID in, and @message out.
        Dim myParams(1) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim sMessage As String = String.Empty

        myParams(0) = New SqlParameter("@LOGIMPORTID", SqlDbType.Int)
        If nLogImportId.Equals(String.Empty) Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = nLogImportId
        End If

        ' An output string needs an explicit size, and 8000 is the largest plain VarChar, so a
        ' longer log message cannot be returned in full.
        myParams(1) = New SqlParameter("@message", SqlDbType.VarChar, 8000)
        myParams(1).Direction = ParameterDirection.Output

        ' Failures are swallowed on purpose, so a database error and an empty log both return an
        ' empty string.
        Try
            SqlHelper.ExecuteNonQuery(strConect, CommandType.StoredProcedure, strSP, myParams)
            If myParams(1).Value Is DBNull.Value Then
                sMessage = String.Empty
            Else
                ' The output value is assigned directly to the String result, up to the 8000
                ' characters the parameter allows.
                sMessage = myParams(1).Value
            End If
        Catch ex As Exception
            'do not throw the exception
        End Try
        Return sMessage
    End Function

    ''' <summary>
    ''' Errors from the database are not caught and reach the caller.
    ''' </summary>
    Public Function GetSummaryImport(ByVal nLogImportId As Integer) As DataSet
        Const strSP As String = "SP_CAMS_GET_TOTAL_IMPORT"
        Dim myParams(0) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsSummaryImport As DataSet

        myParams(0) = New SqlParameter("@LOGIMPORTID", SqlDbType.Int)
        myParams(0).Value = nLogImportId

        ' This call uses the connection-string overload with no Try. The DataSet holds whatever
        ' result sets the procedure returns, under default table names, since none are renamed.
        dsSummaryImport = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)

        Return dsSummaryImport
    End Function

    ''' <summary>
    ''' Non-empty dates are parsed day-first with myDTFI. Parse errors and database errors both
    ''' propagate.
    ''' </summary>
    Public Function GetCasestoExport(ByVal DateIni As String, ByVal DateEnd As String, ByVal sStatus As String) As DataSet
        Const strSP As String = "SP_CAMS_GET_CASES_TO_EXPORT"
        ' Three inputs and no output. The DataSet is returned as produced, with default table
        ' names, and no transaction is used.
        Dim myParams(2) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsCasestoExport As DataSet

        myParams(0) = New SqlParameter("@DATEINI", SqlDbType.DateTime)
        If DateIni Is String.Empty Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = DateTime.Parse(DateIni, myDTFI)
        End If

        myParams(1) = New SqlParameter("@DATEEND", SqlDbType.DateTime)
        If DateEnd Is String.Empty Then
            myParams(1).Value = DBNull.Value
        Else
            myParams(1).Value = DateTime.Parse(DateEnd, myDTFI)
        End If

        ' @VSTATUS has no Size, so SqlClient takes its size from the value sent.
        myParams(2) = New SqlParameter("@VSTATUS", SqlDbType.VarChar)
        If sStatus Is String.Empty Then
            myParams(2).Value = DBNull.Value
        Else
            myParams(2).Value = sStatus
        End If

        ' A parse error above throws before any connection is opened, and a database error throws
        ' from this call.
        dsCasestoExport = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)

        Return dsCasestoExport
    End Function

    ''' <summary>
    ''' Returns the error list for one import log, with no Try, so database errors propagate. The
    ''' log ID it takes is the one ImportCases hands back through strErrorMsg.
    ''' </summary>
    Public Function GetErrorImport(ByVal nLogImportId As Integer) As DataSet
        Const strSP As String = "SP_CAMS_GET_ERRORS_IMPORT"
        Dim myParams(0) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsErrorsImport As DataSet

        myParams(0) = New SqlParameter("@LOGIMPORTID", SqlDbType.Int)
        myParams(0).Value = nLogImportId

        dsErrorsImport = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)

        Return dsErrorsImport
    End Function

    ''' <summary>
    ''' Returns the cases for offline work for this user and access group. Database errors
    ''' propagate.
    ''' </summary>
    Public Function GetWorkOffline(ByVal nUserId As Integer, ByVal sAccessGroup As String) As DataSet
        ' Both arguments are sent as given: nUserId as Int and sAccessGroup as Char 2, so a longer
        ' access group is cut to two characters.
        Const strSP As String = "SP_CAMS_GET_WORK_OFFLINE"
        Dim myParams(1) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsWorkOffline As DataSet

        myParams(0) = New SqlParameter("@USERID", SqlDbType.Int)
        myParams(0).Value = nUserId

        myParams(1) = New SqlParameter("@ACCESSGROUP", SqlDbType.Char, 2)
        myParams(1).Value = sAccessGroup

        dsWorkOffline = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)

        Return dsWorkOffline
    End Function

    ''' <summary>
    ''' Takes no parameters and returns the procedure's result sets under default table names.
    ''' Errors propagate to the caller.
    ''' </summary>
    Public Function GetBatchInf() As DataSet
        Const strSP As String = "SP_CAMS_GET_BATCH_INF"
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsBatchInf As DataSet

        dsBatchInf = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP)

        Return dsBatchInf
    End Function

    ''' <summary>
    ''' Narrows GetErrorImport to one error. Neither ID is checked here, so 0 is sent as a real
    ''' value.
    ''' </summary>
    Public Function GetDetailErrorsImport(ByVal nLogImportId As Integer, ByVal nErrorId As Integer) As DataSet
        Const strSP As String = "SP_CAMS_GET_DETAIL_ERRORS_IMPORT"
        Dim myParams(1) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsErrorsImport As DataSet

        myParams(0) = New SqlParameter("@LOGIMPORTID", SqlDbType.Int)
        myParams(0).Value = nLogImportId
        myParams(1) = New SqlParameter("@ERRORID", SqlDbType.Int)
        myParams(1).Value = nErrorId

        dsErrorsImport = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)

        Return dsErrorsImport
    End Function

    ''' <summary>
    ''' Non-empty dates are parsed day-first with myDTFI. sField is sent as given.
    ''' </summary>
    Public Function GetQuerytoExport(ByVal DateIni As String, ByVal DateEnd As String, ByVal sField As String) As DataSet
        ' Date handling is the same as in GetCasestoExport. Only the third parameter differs, a
        ' Char field in place of the status.
        Const strSP As String = "SP_CAMS_GET_QUERY_TO_EXPORT"
        Dim myParams(2) As SqlParameter
        Dim strConect As String = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        Dim dsQuerytoExport As DataSet

        myParams(0) = New SqlParameter("@DATEINI", SqlDbType.DateTime)
        If DateIni Is String.Empty Then
            myParams(0).Value = DBNull.Value
        Else
            myParams(0).Value = DateTime.Parse(DateIni, myDTFI)
        End If

        myParams(1) = New SqlParameter("@DATEEND", SqlDbType.DateTime)
        If DateEnd Is String.Empty Then
            myParams(1).Value = DBNull.Value
        Else
            myParams(1).Value = DateTime.Parse(DateEnd, myDTFI)
        End If

        ' @FIELD has no Size, so SqlClient sizes it from the value of sField.
        myParams(2) = New SqlParameter("@FIELD", SqlDbType.Char)
        myParams(2).Value = sField

        dsQuerytoExport = SqlHelper.ExecuteDataset(strConect, CommandType.StoredProcedure, strSP, myParams)

        Return dsQuerytoExport
    End Function


End Class
