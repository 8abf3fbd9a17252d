' Reads reminders, lists grant types for them through CC_GrantType, and updates a reminder's
' numeric settings from an EC_Reminder. Both read methods swallow exceptions and return Nothing,
' so callers must check for Nothing. Update reports failure through a Boolean and a ByRef message,
' and no state is kept between calls.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Public Class CC_Reminder

    ''' <summary>
    ''' Any failure, including a missing connection string, returns Nothing instead of raising an
    ''' exception.
    ''' </summary>
    Public Function GetReminders() As DataSet

        Dim objDataSet As DataSet
        Dim strConnString As String
        Dim strSPName As String

        objDataSet = Nothing
        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_REMINDERS"

        Try
            objDataSet = SqlHelper.ExecuteDataset(strConnString, _
                                                            CommandType.StoredProcedure, _
                                                            strSPName)
        Catch ex As Exception
            objDataSet = Nothing
        End Try

        Return objDataSet

    End Function

    Public Function GetGrantTypes() As DataSet
        Dim objGrantType As CC_GrantType
        Dim objDataSet As DataSet

        objGrantType = New CC_GrantType

        Try
            ' Passes 0 for both the page and the records per page; the stored procedure decides
            ' what those values return. Any exception becomes Nothing.
            objDataSet = objGrantType.GetGrantTypes(0, 0)
        Catch ex As Exception
            objDataSet = Nothing
        End Try

        Return objDataSet
    End Function

    ''' <summary>
    ''' Runs the procedure through the connection-string overload, with no explicit transaction.
    ''' Threshold and TTTRBRT must not be Nothing, because Trim is called on both before the Try and
    ''' EC_Reminder leaves them Nothing until they are set.
    ''' </summary>
    Public Function Update(ByVal prmRem As EC_Reminder, _
                           Optional ByRef strErrorMsg As String = "") As Boolean
        'prmRem contains information about the REMINDER
        Dim strConnString As String
        Dim strSPName As String
        Dim objParameters(2) As SqlParameter
        Dim bStatus As Boolean

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_UPDATE_REMINDER"
        bStatus = False

        With prmRem
            objParameters(0) = New SqlParameter("@REMINDERID", SqlDbType.Int)
            objParameters(0).Value = .ReminderID

            objParameters(1) = New SqlParameter("@THRESHOLD", SqlDbType.Int)
            ' Because of Trim, whitespace-only values also become DBNull: "  " is sent as null,
            ' while "30" goes to the Int parameter. CC_GrantType, by contrast, tests only for an
            ' exact empty string.
            If .Threshold.Trim.Equals(String.Empty) = True Then
                objParameters(1).Value = System.DBNull.Value
            Else
                objParameters(1).Value = .Threshold
            End If

            objParameters(2) = New SqlParameter("@TTTRBRT", SqlDbType.Int)
            If .TTTRBRT.Trim.Equals(String.Empty) = True Then
                objParameters(2).Value = System.DBNull.Value
            Else
                objParameters(2).Value = .TTTRBRT
            End If
        End With

        Try
            SqlHelper.ExecuteNonQuery(strConnString, _
                                      CommandType.StoredProcedure, _
                                      strSPName, _
                                      objParameters)
            ' On success strErrorMsg is left as the caller passed it; it is written only in the
            ' Catch.
            bStatus = True
        Catch ex As Exception
            bStatus = False
            strErrorMsg = ex.Message
        End Try

        Return bStatus
    End Function


End Class

''' <summary>
''' The fields have no initializers, so the strings start as Nothing and the id as 0.
''' CC_Reminder.Update reads only ReminderID, Threshold and TTTRBRT.
''' </summary>
Public Class EC_Reminder

    Private _nReminderId As Integer
    Private _strName As String
    Private _strDescription As String
    Private _strDependsonGT As String
    Private _strThreshold As String
    Private _strTTTRBRT As String

    Public Property ReminderID() As Integer
        Get
            Return Me._nReminderId
        End Get
        Set(ByVal Value As Integer)
            Me._nReminderId = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return Me._strName
        End Get
        Set(ByVal Value As String)
            Me._strName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me._strDescription
        End Get
        Set(ByVal Value As String)
            Me._strDescription = Value
        End Set
    End Property

    Public Property DependsonGT() As String
        Get
            Return Me._strDependsonGT
        End Get
        Set(ByVal Value As String)
            Me._strDependsonGT = Value
        End Set
    End Property

    Public Property Threshold() As String
        Get
            Return Me._strThreshold
        End Get
        Set(ByVal Value As String)
            Me._strThreshold = Value
        End Set
    End Property

    Public Property TTTRBRT() As String
        Get
            Return Me._strTTTRBRT
        End Get
        Set(ByVal Value As String)
            Me._strTTTRBRT = Value
        End Set
    End Property
End Class
