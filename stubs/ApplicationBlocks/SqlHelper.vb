' Stand-in for SqlHelper of the Data Access Application Block (Microsoft.ApplicationBlocks.Data), which
' is not served: only the overloads CAMS_BL calls, doing the work with System.Data.SqlClient.

Public NotInheritable Class SqlHelper

    Private Sub New()
    End Sub

    Private Shared Function PrepareCommand(ByVal objConnection As SqlConnection, _
                                           ByVal objTransaction As SqlTransaction, _
                                           ByVal enmCommandType As CommandType, _
                                           ByVal strCommandText As String, _
                                           ByVal arrParameters() As SqlParameter) As SqlCommand
        Dim objCommand As New SqlCommand(strCommandText, objConnection, objTransaction)
        objCommand.CommandType = enmCommandType
        If Not arrParameters Is Nothing Then
            For Each objParameter As SqlParameter In arrParameters
                ' Unset strings arrive as Nothing, which SqlClient would refuse to send.
                If objParameter.Value Is Nothing Then
                    objParameter.Value = DBNull.Value
                End If
                objCommand.Parameters.Add(objParameter)
            Next
        End If
        Return objCommand
    End Function

    Public Shared Function ExecuteNonQuery(ByVal strConnectionString As String, _
                                           ByVal enmCommandType As CommandType, _
                                           ByVal strCommandText As String, _
                                           ByVal ParamArray arrParameters() As SqlParameter) As Integer
        Using objConnection As New SqlConnection(strConnectionString)
            objConnection.Open()
            Return Execute(objConnection, Nothing, enmCommandType, strCommandText, arrParameters, _
                           Function(objCommand) objCommand.ExecuteNonQuery())
        End Using
    End Function

    ''' <summary>
    ''' With transaction Nothing this stub fails with NullReferenceException. With a committed or
    ''' rolled-back transaction, whose Connection is Nothing, it fails only when the command runs.
    ''' The application block throws ArgumentNullException or ArgumentException up front in these
    ''' cases.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal objTransaction As SqlTransaction, _
                                           ByVal enmCommandType As CommandType, _
                                           ByVal strCommandText As String, _
                                           ByVal ParamArray arrParameters() As SqlParameter) As Integer
        Return Execute(objTransaction.Connection, objTransaction, enmCommandType, strCommandText, arrParameters, _
                       Function(objCommand) objCommand.ExecuteNonQuery())
    End Function

    Public Shared Function ExecuteScalar(ByVal strConnectionString As String, _
                                         ByVal enmCommandType As CommandType, _
                                         ByVal strCommandText As String, _
                                         ByVal ParamArray arrParameters() As SqlParameter) As Object
        Using objConnection As New SqlConnection(strConnectionString)
            objConnection.Open()
            Return Execute(objConnection, Nothing, enmCommandType, strCommandText, arrParameters, _
                           Function(objCommand) objCommand.ExecuteScalar())
        End Using
    End Function

    Public Shared Function ExecuteDataset(ByVal strConnectionString As String, _
                                          ByVal enmCommandType As CommandType, _
                                          ByVal strCommandText As String, _
                                          ByVal ParamArray arrParameters() As SqlParameter) As DataSet
        Using objConnection As New SqlConnection(strConnectionString)
            objConnection.Open()
            Return Execute(objConnection, Nothing, enmCommandType, strCommandText, arrParameters, _
                           Function(objCommand)
                               Dim objDataSet As New DataSet
                               Using objAdapter As New SqlDataAdapter(objCommand)
                                   objAdapter.Fill(objDataSet)
                               End Using
                               Return objDataSet
                           End Function)
        End Using
    End Function

    ''' <summary>
    ''' The reader owns the connection it opened: closing the reader closes it.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal strConnectionString As String, _
                                         ByVal enmCommandType As CommandType, _
                                         ByVal strCommandText As String, _
                                         ByVal ParamArray arrParameters() As SqlParameter) As SqlDataReader
        Dim objConnection As New SqlConnection(strConnectionString)
        Try
            objConnection.Open()
            Dim objCommand As SqlCommand = PrepareCommand(objConnection, Nothing, enmCommandType, strCommandText, arrParameters)
            ' The parameters stay attached to the returned command here. The application block
            ' detaches them when all are input parameters, so passing the same SqlParameter
            ' objects to a later call fails in this stub.
            Return objCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            objConnection.Close()
            Throw
        End Try
    End Function

    Private Shared Function Execute(Of T)(ByVal objConnection As SqlConnection, _
                                         ByVal objTransaction As SqlTransaction, _
                                         ByVal enmCommandType As CommandType, _
                                         ByVal strCommandText As String, _
                                         ByVal arrParameters() As SqlParameter, _
                                         ByVal fnRun As Func(Of SqlCommand, T)) As T
        Dim objCommand As SqlCommand = PrepareCommand(objConnection, objTransaction, enmCommandType, strCommandText, arrParameters)
        Try
            Return fnRun(objCommand)
        Finally
            ' Detached so the caller's parameters can be sent again on another command.
            objCommand.Parameters.Clear()
        End Try
    End Function

End Class
