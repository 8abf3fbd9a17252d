' Provides data access for professionals. CC_Professional fetches lookup data and paged lists as
' DataSets, loads one record into an EC_Professional, and inserts, updates or deletes records
' through stored procedures. EC_Professional is the plain property bag those methods read from and
' fill. Each method reads its own connection string, so no state is shared and calls can come in
' any order. Reads rethrow exceptions to the caller, while each write runs in its own transaction
' and reports failure through a Boolean and a ByRef message.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

Public Class CC_Professional

    ''' <summary>
    ''' Returns lookup data for screen controls. The first table is renamed "PROFESSIONS" so callers
    ''' can reach it by name rather than by position. The procedure must return at least one result
    ''' set, because Tables(0) is read without a check.
    ''' </summary>
    Public Function GetDataForControls() As DataSet

        Dim objDataSet As DataSet
        Dim strConnString As String
        Dim strSPName As String

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_PROFESSIONAL_CONTROLSDATA"

        objDataSet = SqlHelper.ExecuteDataset(strConnString, _
                                                        CommandType.StoredProcedure, _
                                                        strSPName)
        objDataSet.Tables(0).TableName = "PROFESSIONS"

        Return objDataSet
    End Function

    ''' <summary>
    ''' Paging is done by the stored procedure from the two values given. The profession filter
    ''' defaults to an empty string, which is sent as "" rather than DBNull; the procedure decides
    ''' what an empty filter means.
    ''' </summary>
    Public Function GetProfessionals(ByVal nPage As Integer, _
                                     ByVal nRecordsPerPage As Integer, _
                                     Optional ByVal prmProfessionId As String = "") As DataSet

        Dim objDataSet As DataSet
        Dim strConnString As String
        Dim strSPName As String
        Dim objParameter(2) As SqlParameter

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_PROFESSIONALS"

        objParameter(0) = New SqlParameter("@PAGE", SqlDbType.Int)
        objParameter(0).Value = nPage
        objParameter(1) = New SqlParameter("@RECORDSPERPAGE", SqlDbType.Int)
        objParameter(1).Value = nRecordsPerPage
        ' The filter is declared here as VarChar(2), while the insert and update declare the
        ' profession as Char(2); both hold two characters.
        objParameter(2) = New SqlParameter("@PROFESSION", SqlDbType.VarChar, 2)
        objParameter(2).Value = prmProfessionId

        objDataSet = SqlHelper.ExecuteDataset(strConnString, _
                                              CommandType.StoredProcedure, _
                                              strSPName, _
                                              objParameter)

        Return objDataSet
    End Function

    ''' <summary>
    ''' Returns a new EC_Professional. If no row matches, the object keeps its initial values, an id
    ''' of 0 and every string "". If several rows return, the last one wins. Exceptions are rethrown
    ''' after the reader is closed.
    ''' </summary>
    Public Function GetProfessionalByID(ByVal nProfessionalID As Integer) As EC_Professional
        Dim strConnString As String
        Dim strSPName As String
        Dim objParameter(0) As SqlParameter
        Dim objDataReader As SqlDataReader

        Dim objProfessional As EC_Professional

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_PROFESSIONALBYID"

        objProfessional = New EC_Professional
        Try
            With objProfessional
                objParameter(0) = New SqlParameter("@PROFESSIONALID", SqlDbType.Int)
                objParameter(0).Value = nProfessionalID
                objDataReader = SqlHelper.ExecuteReader(strConnString, _
                                                        CommandType.StoredProcedure, _
                                                        strSPName, _
                                                        objParameter)

                While objDataReader.Read()
                    ' A null id maps to 0 rather than to an empty string, to match the Integer
                    ' property. A caller therefore sees an id of 0 both when no row matches and
                    ' when the column is null.
                    .ProfessionalID = IIf(objDataReader.Item("PROFESSIONALID") Is DBNull.Value, _
                                          0, objDataReader.Item("PROFESSIONALID"))

                    .Surname = IIf(objDataReader.Item("SURNAME") Is DBNull.Value, _
                                     String.Empty, objDataReader.Item("SURNAME"))

                    .Name = IIf(objDataReader.Item("NAME") Is DBNull.Value, _
                                                               String.Empty, objDataReader.Item("NAME"))

                    .Profession = IIf(objDataReader.Item("PROFESSION") Is DBNull.Value, _
                                               String.Empty, objDataReader.Item("PROFESSION"))

                    .Telephone = IIf(objDataReader.Item("TELEPHONE") Is DBNull.Value, _
                                               String.Empty, objDataReader.Item("TELEPHONE"))

                    .Address = IIf(objDataReader.Item("ADDRESS") Is DBNull.Value, _
                                               String.Empty, objDataReader.Item("ADDRESS"))

                    .Postcode = IIf(objDataReader.Item("POSTCODE") Is DBNull.Value, _
                                               String.Empty, objDataReader.Item("POSTCODE"))

                    .Email = IIf(objDataReader.Item("EMAIL") Is DBNull.Value, _
                                               String.Empty, objDataReader.Item("EMAIL"))

                    .Mobile = IIf(objDataReader.Item("MOBILE") Is DBNull.Value, _
                                               String.Empty, objDataReader.Item("MOBILE"))

                    ' AddedBy and ChangedBy are loaded as well. A fetched object passed straight
                    ' to UpdateProfessional resends the stored ChangedBy unless the caller sets a
                    ' new one.
                    .AddedBy = IIf(objDataReader.Item("ADDEDBY") Is DBNull.Value, _
                                                                       String.Empty, objDataReader.Item("ADDEDBY"))

                    .ChangedBy = IIf(objDataReader.Item("CHANGEDBY") Is DBNull.Value, _
                                                                                 String.Empty, objDataReader.Item("CHANGEDBY"))
                End While
            End With
        Catch ex As Exception
            Throw ex
        Finally
            ' objDataReader is still Nothing if ExecuteReader threw, so the check keeps Finally
            ' from failing.
            If Not (objDataReader Is Nothing) Then
                objDataReader.Close()
            End If
        End Try

        Return objProfessional
    End Function

    ''' <summary>
    ''' Sends no id; the insert parameters begin with the surname. Returns True only after Commit.
    ''' On a failed procedure call it rolls back, puts the exception message in strErrorMsg and
    ''' returns False.
    ''' </summary>
    Public Function SaveProfessional(ByVal prmProfessional As EC_Professional, _
                              Optional ByRef strErrorMsg As String = "") As Boolean
        'prmProfessional contains information about the professional
        Dim strConnString As String
        Dim strSPName As String
        ' In VB the bound 9 gives ten slots, indexes 0 to 9, one for each parameter filled below.
        Dim objParameters(9) As SqlParameter
        Dim bStatus As Boolean
        Dim objConnection As SqlConnection
        Dim objTransaction As SqlTransaction

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_INSERT_PROFESSIONAL"
        bStatus = False

        With prmProfessional
            objParameters(0) = New SqlParameter("@SURNAME", SqlDbType.VarChar, 50)
            objParameters(0).Value = .Surname

            objParameters(1) = New SqlParameter("@NAME", SqlDbType.VarChar, 50)
            objParameters(1).Value = .Name

            ' These widths must match the procedure's parameters; for example, Profession is
            ' Char(2), Postcode Char(7) and Telephone VarChar(12).
            objParameters(2) = New SqlParameter("@PROFESSION", SqlDbType.Char, 2)
            objParameters(2).Value = .Profession

            objParameters(3) = New SqlParameter("@TELEPHONE", SqlDbType.VarChar, 12)
            objParameters(3).Value = .Telephone

            objParameters(4) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            objParameters(4).Value = .Address

            objParameters(5) = New SqlParameter("@POSTCODE", SqlDbType.Char, 7)
            objParameters(5).Value = .Postcode

            objParameters(6) = New SqlParameter("@EMAIL", SqlDbType.VarChar, 50)
            objParameters(6).Value = .Email

            objParameters(7) = New SqlParameter("@MOBILE", SqlDbType.VarChar, 12)
            objParameters(7).Value = .Mobile

            objParameters(8) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
            objParameters(8).Value = .AddedBy

            objParameters(9) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            objParameters(9).Value = .ChangedBy
        End With

        ' Open and BeginTransaction come before the Try, so a connection failure throws to the
        ' caller instead of returning False.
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
            ' Rollback undoes whatever the procedure did before it failed. strErrorMsg is written
            ' only on this path, so after a success it keeps the caller's value.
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

    Public Function UpdateProfessional(ByVal prmProfessional As EC_Professional, _
                                Optional ByRef strErrorMsg As String = "") As Boolean
        'prmProfessional contains information about the professional
        Dim strConnString As String
        Dim strSPName As String
        Dim objParameters(9) As SqlParameter
        Dim bStatus As Boolean
        Dim objConnection As SqlConnection
        Dim objTransaction As SqlTransaction

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_UPDATE_PROFESSIONAL"
        bStatus = False

        With prmProfessional
            objParameters(0) = New SqlParameter("@PROFESSIONALID", SqlDbType.Int)
            objParameters(0).Value = .ProfessionalID

            objParameters(1) = New SqlParameter("@SURNAME", SqlDbType.VarChar, 50)
            objParameters(1).Value = .Surname

            objParameters(2) = New SqlParameter("@NAME", SqlDbType.VarChar, 50)
            objParameters(2).Value = .Name

            objParameters(3) = New SqlParameter("@PROFESSION", SqlDbType.Char, 2)
            objParameters(3).Value = .Profession

            objParameters(4) = New SqlParameter("@TELEPHONE", SqlDbType.VarChar, 12)
            objParameters(4).Value = .Telephone

            objParameters(5) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            objParameters(5).Value = .Address

            objParameters(6) = New SqlParameter("@POSTCODE", SqlDbType.Char, 7)
            objParameters(6).Value = .Postcode

            objParameters(7) = New SqlParameter("@EMAIL", SqlDbType.VarChar, 50)
            objParameters(7).Value = .Email

            objParameters(8) = New SqlParameter("@MOBILE", SqlDbType.VarChar, 12)
            objParameters(8).Value = .Mobile

            objParameters(9) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            objParameters(9).Value = .ChangedBy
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
    ''' Uses only ProfessionalID and ChangedBy, so an EC_Professional with just those two set is
    ''' enough. Success and failure are reported as in SaveProfessional.
    ''' </summary>
    Public Function DeleteProfessional(ByVal prmProfessional As EC_Professional, _
                                Optional ByRef strErrorMsg As String = "") As Boolean
        'prmProfessional contains information about the professional
        Dim strConnString As String
        Dim strSPName As String
        Dim objParameters(1) As SqlParameter
        Dim bStatus As Boolean
        Dim objConnection As SqlConnection
        Dim objTransaction As SqlTransaction

        strConnString = Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_DELETE_PROFESSIONAL"
        bStatus = False

        With prmProfessional
            objParameters(0) = New SqlParameter("@PROFESSIONALID", SqlDbType.Int)
            objParameters(0).Value = .ProfessionalID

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

''' <summary>
''' The string fields start as "", so a property that was never set reads as an empty string rather
''' than Nothing, and the id starts at 0. The properties store and return values with no checks.
''' </summary>
Public Class EC_Professional
    Private _nProfessionalID As Integer
    Private _strSurname As String = ""
    Private _strName As String = ""
    Private _strProfession As String = ""
    Private _strTelephone As String = ""
    Private _strAddress As String = ""
    Private _strPostcode As String = ""
    Private _strEmail As String = ""
    Private _strMobile As String = ""
    Private _strAddedBy As String = ""
    Private _strChangedBy As String = ""

    Public Property ProfessionalID() As Integer
        Get
            Return Me._nProfessionalID
        End Get
        Set(ByVal Value As Integer)
            Me._nProfessionalID = Value
        End Set
    End Property

    Public Property Surname() As String
        Get
            Return Me._strSurname
        End Get
        Set(ByVal Value As String)
            Me._strSurname = Value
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

    Public Property Profession() As String
        Get
            Return Me._strProfession
        End Get
        Set(ByVal Value As String)
            Me._strProfession = Value
        End Set
    End Property

    Public Property Telephone() As String
        Get
            Return Me._strTelephone
        End Get
        Set(ByVal Value As String)
            Me._strTelephone = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return Me._strAddress
        End Get
        Set(ByVal Value As String)
            Me._strAddress = Value
        End Set
    End Property

    Public Property Postcode() As String
        Get
            Return Me._strPostcode
        End Get
        Set(ByVal Value As String)
            Me._strPostcode = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return Me._strEmail
        End Get
        Set(ByVal Value As String)
            Me._strEmail = Value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return Me._strMobile
        End Get
        Set(ByVal Value As String)
            Me._strMobile = Value
        End Set
    End Property

    Public Property AddedBy() As String
        Get
            Return Me._strAddedBy
        End Get
        Set(ByVal Value As String)
            Me._strAddedBy = Value
        End Set
    End Property

    Public Property ChangedBy() As String
        Get
            Return Me._strChangedBy
        End Get
        Set(ByVal Value As String)
            Me._strChangedBy = Value
        End Set
    End Property
End Class
