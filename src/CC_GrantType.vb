' Reads, lists, inserts, updates and deletes grant types through stored procedures, moving single
' records in and out of EC_GrantType and returning lists as a DataSet. Each method reads the
' connection string from application settings on its own, so no state is shared and the methods
' can be called in any order. The read methods let exceptions reach the caller. The three write
' methods each open their own connection and transaction, commit on success, roll back on an
' exception, and report the outcome through a Boolean result and a ByRef error message.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Public Class CC_GrantType

    ''' <summary>
    ''' Returns a new EC_GrantType filled from the reader. If no row matches, the object comes back
    ''' as constructed, with no field assigned here. If several rows come back, each overwrites the
    ''' last, so the final row wins. Exceptions are rethrown after the Finally block has closed the
    ''' reader.
    ''' </summary>
    Public Function GetGrantTypeByID(ByVal strGrantTypeID As String) As EC_GrantType
        Dim strConnString As String
        Dim strSPName As String
        Dim objParameter(0) As SqlParameter
        Dim objDataReader As SqlDataReader

        Dim objGrantType As EC_GrantType

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_GRANTTYPEBYID"

        objGrantType = New EC_GrantType
        Try
            With objGrantType
                ' The id is sent as a three-character Char parameter, the same width that save,
                ' update and delete use.
                objParameter(0) = New SqlParameter("@GRANTTYPEID", SqlDbType.Char, 3)
                objParameter(0).Value = strGrantTypeID
                objDataReader = SqlHelper.ExecuteReader(strConnString, _
                                                        CommandType.StoredProcedure, _
                                                        strSPName, _
                                                        objParameter)

                While objDataReader.Read()
                    ' IIf evaluates both of its branches, so the column is read twice, and a DB
                    ' null becomes an empty string rather than DBNull.
                    .GrantTypeID = IIf(objDataReader.Item("GRANTTYPEID") Is DBNull.Value, _
                                                                                String.Empty, objDataReader.Item("GRANTTYPEID"))

                    .Description = IIf(objDataReader.Item("DESCRIPTION") Is DBNull.Value, _
                                       String.Empty, objDataReader.Item("DESCRIPTION"))

                    ' Threshold is held as a string. A null threshold comes back as String.Empty,
                    ' and SaveGrantType and UpdateGrantType turn String.Empty back into DBNull, so
                    ' a null survives a read-then-save round trip.
                    .Threshold = IIf(objDataReader.Item("THRESHOLD") Is DBNull.Value, _
                                                          String.Empty, objDataReader.Item("THRESHOLD"))
                End While
            End With
        Catch ex As Exception
            Throw ex
        Finally
            ' objDataReader is still Nothing if ExecuteReader threw, so this check stops Close
            ' from raising a second exception inside Finally.
            If Not (objDataReader Is Nothing) Then
                objDataReader.Close()
            End If
        End Try

        Return objGrantType

    End Function

    ''' <summary>
    ''' Both paging values go straight to the stored procedure, which does the paging.
    ''' CC_Reminder.GetGrantTypes calls this with 0 and 0.
    ''' </summary>
    Public Function GetGrantTypes(ByVal nPage As Integer, _
                                  ByVal nRecordsPerPage As Integer) As DataSet

        Dim objDataSet As DataSet
        Dim strConnString As String
        Dim strSPName As String
        Dim objParameter(1) As SqlParameter

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_GRANTTYPES"

        objParameter(0) = New SqlParameter("@PAGE", SqlDbType.Int)
        objParameter(0).Value = nPage
        objParameter(1) = New SqlParameter("@RECORDSPERPAGE", SqlDbType.Int)
        objParameter(1).Value = nRecordsPerPage

        objDataSet = SqlHelper.ExecuteDataset(strConnString, _
                                              CommandType.StoredProcedure, _
                                              strSPName, _
                                              objParameter)

        Return objDataSet
    End Function

    ''' <summary>
    ''' Returns True only after Commit. If the procedure call fails, the transaction is rolled back,
    ''' strErrorMsg receives the exception message and the result is False. On success strErrorMsg
    ''' keeps whatever the caller passed in.
    ''' </summary>
    Public Function SaveGrantType(ByVal prmEC_GrantType As EC_GrantType, _
                           Optional ByRef strErrorMsg As String = "") As Boolean

        Dim strConnString As String
        Dim strSPName As String
        Dim objParameters(4) As SqlParameter
        Dim bStatus As Boolean
        Dim objConnection As SqlConnection
        Dim objTransaction As SqlTransaction

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_INSERT_GRANTTYPE"
        bStatus = False

        With prmEC_GrantType
            objParameters(0) = New SqlParameter("@GRANTTYPEID", SqlDbType.Char, 3)
            objParameters(0).Value = .GrantTypeID

            objParameters(1) = New SqlParameter("@DESCRIPTION", SqlDbType.VarChar, 50)
            objParameters(1).Value = .Description

            objParameters(2) = New SqlParameter("@THRESHOLD", SqlDbType.Int)
            ' Only an exact empty string becomes DBNull. Other text, such as "250", is handed to
            ' the Int parameter and converted when the command runs, and whitespace such as " " is
            ' sent as it is.
            If .Threshold = String.Empty Then
                objParameters(2).Value = System.DBNull.Value
            Else
                objParameters(2).Value = .Threshold
            End If

            objParameters(3) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
            objParameters(3).Value = .AddedBy

            objParameters(4) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            objParameters(4).Value = .ChangedBy
        End With

        ' The connection is opened and the transaction begun before the Try, so a failure in
        ' either one reaches the caller as an exception instead of returning False.
        objConnection = New SqlConnection(strConnString)
        objConnection.Open()
        ' This transaction is passed to SqlHelper, so the procedure runs on this connection and
        ' inside this transaction.
        objTransaction = objConnection.BeginTransaction()

        Try
            SqlHelper.ExecuteNonQuery(objTransaction, _
                                      CommandType.StoredProcedure, _
                                      strSPName, _
                                      objParameters)
            objTransaction.Commit()
            bStatus = True
        Catch ex As Exception
            objTransaction.Rollback()
            bStatus = False
            strErrorMsg = ex.Message
        Finally
            ' The connection is closed after a commit and after a rollback alike; the state check
            ' skips Close when the connection is no longer open.
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
        End Try

        Return bStatus
    End Function

    Public Function UpdateGrantType(ByVal prmEC_GrantType As EC_GrantType, _
                               Optional ByRef strErrorMsg As String = "") As Boolean

        Dim strConnString As String
        Dim strSPName As String
        Dim objParameters(3) As SqlParameter
        Dim bStatus As Boolean
        Dim objConnection As SqlConnection
        Dim objTransaction As SqlTransaction


        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_UPDATE_GRANTTYPE"
        bStatus = False

        With prmEC_GrantType
            objParameters(0) = New SqlParameter("@GRANTTYPEID", SqlDbType.Char, 3)
            objParameters(0).Value = .GrantTypeID

            objParameters(1) = New SqlParameter("@DESCRIPTION", SqlDbType.VarChar, 50)
            objParameters(1).Value = .Description

            objParameters(2) = New SqlParameter("@THRESHOLD", SqlDbType.Int)
            If .Threshold = String.Empty Then
                objParameters(2).Value = System.DBNull.Value
            Else
                objParameters(2).Value = .Threshold
            End If

            objParameters(3) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            objParameters(3).Value = .ChangedBy
        End With

        objConnection = New SqlConnection(strConnString)
        objConnection.Open()
        objTransaction = objConnection.BeginTransaction()

        Try
            SqlHelper.ExecuteNonQuery(objTransaction, _
                                      CommandType.StoredProcedure, _
                                      strSPName, _
                                      objParameters)
            objTransaction.Commit()
            bStatus = True
        Catch ex As Exception
            objTransaction.Rollback()
            bStatus = False
            strErrorMsg = ex.Message
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
        End Try

        Return bStatus
    End Function

    ''' <summary>
    ''' Deletes the grant type named by GrantTypeID and sends ChangedBy with it; the argument's
    ''' other fields are ignored. Success and failure are reported as in SaveGrantType.
    ''' </summary>
    Public Function DeleteGrantOffice(ByVal prmEC_GrantType As EC_GrantType, _
                             Optional ByRef strErrorMsg As String = "") As Boolean

        Dim strConnString As String
        Dim strSPName As String
        Dim objParameters(1) As SqlParameter
        Dim bStatus As Boolean
        Dim objConnection As SqlConnection
        Dim objTransaction As SqlTransaction


        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_DELETE_GRANTTYPE"
        bStatus = False

        With prmEC_GrantType
            objParameters(0) = New SqlParameter("@GRANTTYPEID", SqlDbType.Char, 3)
            objParameters(0).Value = .GrantTypeID

            objParameters(1) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            objParameters(1).Value = .ChangedBy
        End With

        objConnection = New SqlConnection(strConnString)
        objConnection.Open()
        objTransaction = objConnection.BeginTransaction()

        Try
            SqlHelper.ExecuteNonQuery(objTransaction, _
                                      CommandType.StoredProcedure, _
                                      strSPName, _
                                      objParameters)
            objTransaction.Commit()
            bStatus = True
        Catch ex As Exception
            objTransaction.Rollback()
            bStatus = False
            strErrorMsg = ex.Message
        Finally
            If objConnection.State = ConnectionState.Open Then
                objConnection.Close()
            End If
        End Try

        Return bStatus
    End Function


End Class
