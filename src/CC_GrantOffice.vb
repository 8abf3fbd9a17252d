' Reads and writes grant office records, and the advisors linked to them, by calling stored
' procedures through SqlHelper with the connection string from the application settings. The read
' methods either return a DataSet (offices for an advisor, or one page of offices) or fill an
' EC_GrantOffice, which then loads its advisors with a second query. The insert, update and delete
' methods each open their own connection and transaction. They run the office procedure and then
' any advisor procedures on that same transaction, so the changes commit or roll back together.
' They report the outcome as a Boolean and pass the exception message back through strErrorMsg.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Public Class CC_GrantOffice

    Public Function GetGrantOfficeByAdvisor(ByVal nAdvisorID As Integer) As System.Data.DataSet

        Dim prmArray(0) As SqlParameter
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_GOBYADVISOR"

        Dim ds As DataSet
        Try
            prmArray(0) = New SqlParameter("@USERID", SqlDbType.Int)
            prmArray(0).Value = nAdvisorID

            ds = SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, strSQL, prmArray)
        Catch ex As Exception
            ds = Nothing
        End Try
        Return (ds)

    End Function

    ''' <summary>
    ''' A new EC_GrantOffice is always returned, even when no row matches. In that case its fields
    ''' keep their defaults: GrantOfficeID, Name, Address, Postcode and Advisors are Nothing, and
    ''' AddedBy and ChangedBy are "".
    ''' </summary>
    Public Function GetGrantOfficeByID(ByVal strGOID As String) As EC_GrantOffice
        Dim prmArray(0) As SqlParameter
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_GRANTOFFICEBYID"

        Dim dr As SqlDataReader
        Dim objGrantOffice As New EC_GrantOffice
        Try
            ' The id is sent as a two-character NChar, the same shape used for @GRANTOFFICEID
            ' everywhere in this class.
            prmArray(0) = New SqlParameter("@GRANTOFFICEID", SqlDbType.NChar, 2)
            prmArray(0).Value = strGOID
            dr = SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, strSQL, prmArray)
            With objGrantOffice
                ' Each row overwrites the object's fields, so if several rows come back the last
                ' one wins, and the advisor query runs once per row.
                While dr.Read()
                    ' A null column becomes an empty string, so a loaded office never holds DBNull
                    ' in these fields.
                    .GrantOfficeID = IIf(dr("GRANTOFFICEID") Is DBNull.Value, String.Empty, dr("GRANTOFFICEID"))
                    .Name = IIf(dr("NAME") Is DBNull.Value, String.Empty, dr("NAME"))
                    .Address = IIf(dr("ADDRESS") Is DBNull.Value, String.Empty, dr("ADDRESS"))
                    .Postcode = IIf(dr("POSTCODE") Is DBNull.Value, String.Empty, dr("POSTCODE"))
                    ' The advisors are loaded on a separate reader and connection, using the id
                    ' just read from the row, while this reader is still open.
                    .Advisors = GetAdvisorsByGO(.GrantOfficeID)
                End While
            End With
        Catch ex As Exception
            Throw (ex)
        Finally
            If Not dr Is Nothing Then
                ' The reader is closed in Finally, whether the read succeeds or the exception is
                ' rethrown.
                dr.Close()
            End If
        End Try
        Return (objGrantOffice)
    End Function

    ''' <summary>
    ''' Grows the result array by one element for each row read. For example, three rows give
    ''' indices 0 to 2. With no rows the array is never dimensioned, so Nothing is returned rather
    ''' than an empty array.
    ''' </summary>
    Private Function GetAdvisorsByGO(ByVal strGOID As String) As EC_GrantOffice_Advisor()
        Dim prmArray(0) As SqlParameter
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_ADVISORSBYGO"
        Dim arrAdvisors() As EC_GrantOffice_Advisor
        Dim dr As SqlDataReader

        Try
            prmArray(0) = New SqlParameter("@GRANTOFFICEID", SqlDbType.NChar, 2)
            prmArray(0).Value = strGOID
            dr = SqlHelper.ExecuteReader(strConn, CommandType.StoredProcedure, strSQL, prmArray)
            Dim i As Integer = 0
            While dr.Read()
                ReDim Preserve arrAdvisors(i)
                arrAdvisors(i) = New EC_GrantOffice_Advisor
                With arrAdvisors(i)
                    ' A null USERID becomes 0 and null text columns become empty strings.
                    .UserID = IIf(dr("USERID") Is DBNull.Value, 0, dr("USERID"))
                    .GrantOfficeID = IIf(dr("GRANTOFFICEID") Is DBNull.Value, String.Empty, dr("GRANTOFFICEID"))
                    .AccessGroup = IIf(dr("ACCESSGROUP") Is DBNull.Value, String.Empty, dr("ACCESSGROUP"))
                End With
                i = i + 1
            End While
        Catch ex As Exception
            Throw (ex)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
            End If
        End Try
        ' Nothing here is handled downstream: SaveGrantOfficeAdvisors treats a Nothing Advisors
        ' array as no advisors to insert.
        Return (arrAdvisors)
    End Function

    ''' <summary>
    ''' The page number and page size go to the procedure unchanged, and the procedure does the
    ''' paging. There is no Try here, so database exceptions reach the caller.
    ''' </summary>
    Public Function GetGrantOffices(ByVal nPage As Integer, ByVal nRecordsPerPage As Integer) As System.Data.DataSet
        Dim prmArray(1) As SqlParameter
        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_GET_GRANTOFFICES"

        prmArray(0) = New SqlParameter("@PAGE", SqlDbType.Int)
        prmArray(0).Value = nPage

        prmArray(1) = New SqlParameter("@RECORDSPERPAGE", SqlDbType.Int)
        prmArray(1).Value = nRecordsPerPage

        Dim ds As DataSet

        ds = SqlHelper.ExecuteDataset(strConn, CommandType.StoredProcedure, strSQL, prmArray)
        Return (ds)

    End Function

    ''' <summary>
    ''' Inserts the office and then its advisors in one transaction. It returns True only after the
    ''' commit. On any exception it rolls back, returns False and writes the message into
    ''' strErrorMsg, which is left as passed when the save succeeds.
    ''' </summary>
    Public Function SaveGrantOffice(ByVal prmGrantOffice As EC_GrantOffice, Optional ByRef strErrorMsg As String = "") As Boolean

        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_SET_INSERT_GRANTOFFICE"

        Dim prmArray(5) As SqlParameter
        Dim sqlCon As SqlConnection
        Dim sqlTran As SqlTransaction
        Dim bReturnValue As Boolean = False

        With prmGrantOffice

            prmArray(0) = New SqlParameter("@GRANTOFFICEID", SqlDbType.NChar, 2)
            prmArray(0).Value = .GrantOfficeID

            prmArray(1) = New SqlParameter("@NAME", SqlDbType.VarChar, 50)
            prmArray(1).Value = .Name

            prmArray(2) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            prmArray(2).Value = .Address

            prmArray(3) = New SqlParameter("@POSTCODE", SqlDbType.NChar, 7)
            prmArray(3).Value = .Postcode

            prmArray(4) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
            prmArray(4).Value = .AddedBy

            prmArray(5) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            prmArray(5).Value = .ChangedBy

        End With

        ' The connection is opened and the transaction begun before the Try. A failure at this
        ' point therefore throws to the caller instead of returning False.
        sqlCon = New SqlConnection(strConn)
        sqlCon.Open()
        sqlTran = sqlCon.BeginTransaction
        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSQL, prmArray)
            ' The advisors are inserted after the office row on the same transaction, so a failing
            ' advisor insert also undoes the office insert.
            SaveGrantOfficeAdvisors(prmGrantOffice, sqlTran)
            sqlTran.Commit()
            bReturnValue = True
        Catch ex As Exception
            sqlTran.Rollback()
            bReturnValue = False
            strErrorMsg = ex.Message
        Finally
            ' The connection is closed in both the success and the rollback paths.
            If sqlCon.State = ConnectionState.Open Then
                sqlCon.Close()
            End If
        End Try

        Return (bReturnValue)

    End Function

    ''' <summary>
    ''' Runs the advisor insert procedure once for each entry, on the caller's transaction, which
    ''' must already be open. Every row takes the parent office's GrantOfficeID, AddedBy and
    ''' ChangedBy, not the advisor's own GrantOfficeID. A Nothing array inserts nothing, and any
    ''' failure propagates so that the caller rolls back.
    ''' </summary>
    Private Sub SaveGrantOfficeAdvisors(ByVal prmGrantOffice As EC_GrantOffice, ByVal sqlTran As SqlTransaction)

        Dim strSQL As String = "SP_CAMS_SET_INSERT_GRANTOFFICE_ADVISOR"
        Dim arrAdvisors() As EC_GrantOffice_Advisor = prmGrantOffice.Advisors
        If arrAdvisors Is Nothing Then Exit Sub

        Dim i As Integer
        For i = 0 To arrAdvisors.Length - 1
            Dim prmArray(3) As SqlParameter
            With arrAdvisors(i)

                prmArray(0) = New SqlParameter("@GRANTOFFICEID", SqlDbType.NChar, 2)
                prmArray(0).Value = prmGrantOffice.GrantOfficeID

                prmArray(1) = New SqlParameter("@USERID", SqlDbType.Int)
                prmArray(1).Value = .UserID

                prmArray(2) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
                prmArray(2).Value = prmGrantOffice.AddedBy

                prmArray(3) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
                prmArray(3).Value = prmGrantOffice.ChangedBy

            End With

            Try
                SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSQL, prmArray)
            Catch ex As Exception
                Throw (ex)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Updates the office fields except AddedBy, then replaces its advisor links inside one
    ''' transaction. For example, if the stored advisors are 5 and 7 and the object holds 7 and 9,
    ''' the office has exactly 7 and 9 after the commit. If Advisors is Nothing, it ends with none.
    ''' </summary>
    Public Function UpdateGrantOffice(ByVal prmGrantOffice As EC_GrantOffice, Optional ByRef strErrorMsg As String = "") As Boolean

        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_SET_UPDATE_GRANTOFFICE"

        Dim prmArray(4) As SqlParameter
        Dim sqlCon As SqlConnection
        Dim sqlTran As SqlTransaction
        Dim bReturnValue As Boolean = False

        With prmGrantOffice

            prmArray(0) = New SqlParameter("@GRANTOFFICEID", SqlDbType.NChar, 2)
            prmArray(0).Value = .GrantOfficeID

            prmArray(1) = New SqlParameter("@NAME", SqlDbType.VarChar, 50)
            prmArray(1).Value = .Name

            prmArray(2) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            prmArray(2).Value = .Address

            prmArray(3) = New SqlParameter("@POSTCODE", SqlDbType.NChar, 7)
            prmArray(3).Value = .Postcode

            prmArray(4) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            prmArray(4).Value = .ChangedBy

        End With

        sqlCon = New SqlConnection(strConn)
        sqlCon.Open()
        sqlTran = sqlCon.BeginTransaction
        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSQL, prmArray)
            ' The delete must run before the insert, or the new set would be added on top of the
            ' old links and then removed with them.
            DeleteGrantOfficeAdvisors(prmGrantOffice, sqlTran)
            SaveGrantOfficeAdvisors(prmGrantOffice, sqlTran)
            sqlTran.Commit()
            bReturnValue = True
        Catch ex As Exception
            sqlTran.Rollback()
            bReturnValue = False
            strErrorMsg = ex.Message
        Finally
            If sqlCon.State = ConnectionState.Open Then
                sqlCon.Close()
            End If
        End Try

        Return (bReturnValue)
    End Function

    ''' <summary>
    ''' Removes every advisor link for the office id on the caller's transaction and lets exceptions
    ''' propagate so that the caller rolls back.
    ''' </summary>
    Private Sub DeleteGrantOfficeAdvisors(ByVal prmGrantOffice As EC_GrantOffice, ByVal sqlTran As SqlTransaction)
        Dim strSQL As String = "SP_CAMS_SET_DELETE_GRANTOFFICE_ADVISOR"
        Dim prmArray(0) As SqlParameter

        prmArray(0) = New SqlParameter("@GRANTOFFICEID", SqlDbType.NChar, 2)
        prmArray(0).Value = prmGrantOffice.GrantOfficeID

        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSQL, prmArray)
        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends only the id and ChangedBy to the delete procedure. It does not call
    ''' DeleteGrantOfficeAdvisors, so whatever happens to the advisor links is left to the
    ''' procedure.
    ''' </summary>
    Public Function DeleteGrantOffice(ByVal prmGrantOffice As EC_GrantOffice, Optional ByRef strErrorMsg As String = "") As Boolean

        Dim strConn As String = ConfigurationSettings.AppSettings("ConnectionString")
        Dim strSQL As String = "SP_CAMS_SET_DELETE_GRANTOFFICE"

        Dim prmArray(1) As SqlParameter
        Dim sqlCon As SqlConnection
        Dim sqlTran As SqlTransaction
        Dim bReturnValue As Boolean = False

        With prmGrantOffice

            prmArray(0) = New SqlParameter("@GRANTOFFICEID", SqlDbType.NChar, 2)
            prmArray(0).Value = .GrantOfficeID

            prmArray(1) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            prmArray(1).Value = .ChangedBy

        End With

        sqlCon = New SqlConnection(strConn)
        sqlCon.Open()
        sqlTran = sqlCon.BeginTransaction
        Try
            SqlHelper.ExecuteNonQuery(sqlTran, CommandType.StoredProcedure, strSQL, prmArray)
            sqlTran.Commit()
            bReturnValue = True
        Catch ex As Exception
            sqlTran.Rollback()
            bReturnValue = False
            strErrorMsg = ex.Message
        Finally
            If sqlCon.State = ConnectionState.Open Then
                sqlCon.Close()
            End If
        End Try

        Return (bReturnValue)
    End Function

End Class
