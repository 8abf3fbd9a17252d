' Data access for contractor records: each method reads the connection string from the
' ConnectionString app setting and calls one stored procedure through SqlHelper. The read methods
' return DataSets for lookup lists and paged lists, or fill an EC_Contractor from a data reader.
' The three write methods copy EC_Contractor properties into SqlParameters and run their procedure
' inside a transaction on a connection they open and close themselves. A failed procedure call is
' reported through the Boolean result and the optional ByRef message instead of an exception. No
' state is kept between calls, so the methods can be called in any order.
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data


Public Class CC_Contractor

    ''' <summary>
    ''' Returns the lookup data for form controls in one round trip. The procedure must return at
    ''' least two result sets: the first is renamed LOCATIONS and the second WARRANTY so callers can
    ''' find them by name. With fewer result sets, Tables(1) throws.
    ''' </summary>
    Public Function GetDataForControls() As DataSet

        Dim ds As DataSet

        Dim strConnectionString, strSPName As String
        strConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_CONTRACTORS_CONTROLSDATA"
        ds = SqlHelper.ExecuteDataset(strConnectionString, CommandType.StoredProcedure, strSPName)

        ds.Tables(0).TableName = "LOCATIONS"
        ds.Tables(1).TableName = "WARRANTY"

        Return ds

    End Function


    ''' <summary>
    ''' Paging is left entirely to the stored procedure. Both values are passed through unchanged,
    ''' so the procedure decides which rows a given page covers and what happens with zero or
    ''' negative values.
    ''' </summary>
    Public Function GetContractors(ByVal nPage As Integer, ByVal nRecordsPerPage As Integer) As DataSet

        Dim ds As DataSet
        Dim params(1) As SqlParameter

        Dim strConnectionString, strSPName As String
        strConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_CONTRACTORS"

        params(0) = New SqlParameter("@PAGE", SqlDbType.Int)
        params(0).Value = nPage
        params(1) = New SqlParameter("@RECORDSPERPAGE", SqlDbType.Int)
        params(1).Value = nRecordsPerPage

        ds = SqlHelper.ExecuteDataset(strConnectionString, CommandType.StoredProcedure, strSPName, params)

        Return ds

    End Function


    ''' <summary>
    ''' Fills a new EC_Contractor from the reader. If the procedure returns no row, the object keeps
    ''' its defaults (ContractorId 0, every string empty), so callers test ContractorId = 0 rather
    ''' than Nothing. If it returns several rows, each row overwrites the previous one and the last
    ''' row wins.
    ''' </summary>
    Public Function GetContractorByID(ByVal nContractorID As Integer) As EC_Contractor

        Dim params(0) As SqlParameter
        Dim drContractor As SqlDataReader
        Dim ec_Contractor As New EC_Contractor

        Dim strConnectionString, strSPName As String
        strConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_GET_CONTRACTORBYID"

        Try
            params(0) = New SqlParameter("@CONTRACTORID", SqlDbType.Int)
            params(0).Value = nContractorID
            drContractor = SqlHelper.ExecuteReader(strConnectionString, CommandType.StoredProcedure, strSPName, params)

            With ec_Contractor
                While drContractor.Read
                    ' Each column maps DBNull to a default (0 for the id, String.Empty for
                    ' everything else) before the late-bound IIf result is converted to the
                    ' property type. A non-null VALUEWORK number therefore arrives in ValueWork as
                    ' text.
                    .ContractorId = IIf(drContractor("CONTRACTORID") Is DBNull.Value, 0, drContractor("CONTRACTORID"))
                    .CompanyName = IIf(drContractor("COMPANYNAME") Is DBNull.Value, String.Empty, drContractor("COMPANYNAME"))
                    .ContactName = IIf(drContractor("CONTACTNAME") Is DBNull.Value, String.Empty, drContractor("CONTACTNAME"))
                    .Email = IIf(drContractor("EMAIL") Is DBNull.Value, String.Empty, drContractor("EMAIL"))
                    .Fax = IIf(drContractor("FAX") Is DBNull.Value, String.Empty, drContractor("FAX"))
                    .Location = IIf(drContractor("LOCATION") Is DBNull.Value, String.Empty, drContractor("LOCATION"))
                    .Mobile = IIf(drContractor("MOBILE") Is DBNull.Value, String.Empty, drContractor("MOBILE"))
                    .Postcode = IIf(drContractor("POSTCODE") Is DBNull.Value, String.Empty, drContractor("POSTCODE"))
                    .Telephone = IIf(drContractor("TELEPHONE") Is DBNull.Value, String.Empty, drContractor("TELEPHONE"))
                    .ValueWork = IIf(drContractor("VALUEWORK") Is DBNull.Value, String.Empty, drContractor("VALUEWORK"))
                    .VATReg = IIf(drContractor("VATREG") Is DBNull.Value, String.Empty, drContractor("VATREG"))
                    .WarrantyID = IIf(drContractor("WARRANTYID") Is DBNull.Value, String.Empty, drContractor("WARRANTYID"))
                    .Address = IIf(drContractor("ADDRESS") Is DBNull.Value, String.Empty, drContractor("ADDRESS"))
                    .VATNumber = IIf(drContractor("VATNUMBER") Is DBNull.Value, String.Empty, drContractor("VATNUMBER"))
                    .AddedBy = IIf(drContractor("ADDEDBY") Is DBNull.Value, String.Empty, drContractor("ADDEDBY"))
                    .ChangedBy = IIf(drContractor("CHANGEDBY") Is DBNull.Value, String.Empty, drContractor("CHANGEDBY"))
                End While
            End With
        Catch ex As Exception
            Throw ex
        Finally
            ' drContractor is still Nothing if ExecuteReader failed, so this check keeps Finally
            ' from raising a second exception. Closing the reader is the only cleanup here,
            ' because this method never holds a connection object of its own.
            If Not drContractor Is Nothing Then
                drContractor.Close()
            End If
        End Try

        Return ec_Contractor

    End Function


    ''' <summary>
    ''' Inserts a new contractor. ContractorId is not sent, and no id produced by the insert is read
    ''' back into prmContractor. Returns True only after the commit. If the procedure fails, the
    ''' transaction is rolled back, the method returns False and the exception message goes into
    ''' strErrorMsg.
    ''' </summary>
    Public Function SaveContractor(ByVal prmContractor As EC_Contractor, Optional ByRef strErrorMsg As String = "") As Boolean

        Dim params(14) As SqlParameter
        Dim bIsInserted As Boolean = False

        Dim strConnectionString, strSPName As String
        strConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_INSERT_CONTRACTOR"

        With prmContractor
            params(0) = New SqlParameter("@COMPANYNAME", SqlDbType.VarChar, 100)
            params(0).Value = .CompanyName
            params(1) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            params(1).Value = .Address
            params(2) = New SqlParameter("@TELEPHONE", SqlDbType.VarChar, 12)
            params(2).Value = .Telephone
            params(3) = New SqlParameter("@FAX", SqlDbType.VarChar, 11)
            params(3).Value = .Fax
            params(4) = New SqlParameter("@EMAIL", SqlDbType.VarChar, 50)
            params(4).Value = .Email
            params(5) = New SqlParameter("@MOBILE", SqlDbType.VarChar, 12)
            params(5).Value = .Mobile
            params(6) = New SqlParameter("@LOCATION", SqlDbType.Char, 2)
            params(6).Value = .Location
            params(7) = New SqlParameter("@VATREG", SqlDbType.Char, 1)
            params(7).Value = .VATReg
            params(8) = New SqlParameter("@WARRANTYID", SqlDbType.Char, 2)
            params(8).Value = .WarrantyID
            params(9) = New SqlParameter("@VATNUMBER", SqlDbType.Char, 9)
            params(9).Value = .VATNumber
            params(10) = New SqlParameter("@CONTACTNAME", SqlDbType.VarChar, 60)
            params(10).Value = .ContactName
            params(11) = New SqlParameter("@VALUEWORK", SqlDbType.Decimal)
            ' ValueWork is text: an empty value is sent as NULL, and anything else must parse as a
            ' decimal in the current culture, so "2500.75" becomes 2500.75. A value such as "abc"
            ' makes Convert.ToDecimal throw here, before the Try, so the exception reaches the
            ' caller instead of strErrorMsg. ValueWork set to Nothing also throws at the Equals
            ' call.
            If .ValueWork.Equals(String.Empty) Then
                params(11).Value = DBNull.Value
            Else
                params(11).Value = Convert.ToDecimal(.ValueWork)
            End If

            params(12) = New SqlParameter("@POSTCODE", SqlDbType.VarChar, 7)
            params(12).Value = .Postcode
            params(13) = New SqlParameter("@ADDEDBY", SqlDbType.VarChar, 15)
            params(13).Value = .AddedBy
            params(14) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            params(14).Value = .ChangedBy
        End With

        ' The connection is opened outside the Try, so a failed Open also propagates as an
        ' exception rather than returning False.
        Dim cn As New SqlConnection(strConnectionString)
        cn.Open()
        ' The transaction wraps the single procedure call so that a failure inside it is rolled
        ' back. SqlHelper receives the transaction and runs the command on that transaction's
        ' connection.
        Dim tx As SqlTransaction = cn.BeginTransaction
        Try
            SqlHelper.ExecuteNonQuery(tx, CommandType.StoredProcedure, strSPName, params)
            tx.Commit()
            bIsInserted = True
        Catch ex As Exception
            tx.Rollback()
            bIsInserted = False
            strErrorMsg = ex.Message
        Finally
            ' Runs whether the commit succeeded or not, so the connection opened above is closed
            ' on every path that reaches the Try.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return bIsInserted

    End Function


    ''' <summary>
    ''' Updates the contractor identified by ContractorId. It sends the same fields as the insert
    ''' except AddedBy, which is not sent. Commit, rollback and error-message handling match
    ''' SaveContractor.
    ''' </summary>
    Public Function UpdateContractor(ByVal prmContractor As EC_Contractor, Optional ByRef strErrorMsg As String = "") As Boolean

        Dim params(14) As SqlParameter
        Dim bIsUpdated As Boolean = False

        Dim strConnectionString, strSPName As String
        strConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_UPDATE_CONTRACTOR"

        With prmContractor
            ' The integer id goes into a VarChar parameter, so it reaches the procedure as text.
            params(0) = New SqlParameter("@CONTRACTORID", SqlDbType.VarChar, 100)
            params(0).Value = .ContractorId
            params(1) = New SqlParameter("@COMPANYNAME", SqlDbType.VarChar, 100)
            params(1).Value = .CompanyName
            params(2) = New SqlParameter("@ADDRESS", SqlDbType.VarChar, 100)
            params(2).Value = .Address
            params(3) = New SqlParameter("@TELEPHONE", SqlDbType.VarChar, 12)
            params(3).Value = .Telephone
            params(4) = New SqlParameter("@FAX", SqlDbType.VarChar, 11)
            params(4).Value = .Fax
            params(5) = New SqlParameter("@EMAIL", SqlDbType.VarChar, 50)
            params(5).Value = .Email
            params(6) = New SqlParameter("@MOBILE", SqlDbType.VarChar, 12)
            params(6).Value = .Mobile
            params(7) = New SqlParameter("@LOCATION", SqlDbType.Char, 2)
            params(7).Value = .Location
            params(8) = New SqlParameter("@VATREG", SqlDbType.Char, 1)
            params(8).Value = .VATReg
            params(9) = New SqlParameter("@WARRANTYID", SqlDbType.Char, 2)
            params(9).Value = .WarrantyID
            params(10) = New SqlParameter("@VATNUMBER", SqlDbType.Char, 9)
            params(10).Value = .VATNumber
            params(11) = New SqlParameter("@CONTACTNAME", SqlDbType.VarChar, 60)
            params(11).Value = .ContactName
            params(12) = New SqlParameter("@VALUEWORK", SqlDbType.Decimal)
            ' Same ValueWork rule as SaveContractor: an empty value gives NULL, and anything else
            ' must parse as a decimal or the exception escapes before the transaction starts.
            If .ValueWork.Equals(String.Empty) Then
                params(12).Value = DBNull.Value
            Else
                params(12).Value = Convert.ToDecimal(.ValueWork)
            End If
            params(13) = New SqlParameter("@POSTCODE", SqlDbType.VarChar, 7)
            params(13).Value = .Postcode
            params(14) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            params(14).Value = .ChangedBy

        End With

        Dim cn As New SqlConnection(strConnectionString)
        cn.Open()
        Dim tx As SqlTransaction = cn.BeginTransaction
        Try
            SqlHelper.ExecuteNonQuery(tx, CommandType.StoredProcedure, strSPName, params)
            tx.Commit()
            bIsUpdated = True
        Catch ex As Exception
            tx.Rollback()
            bIsUpdated = False
            strErrorMsg = ex.Message
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return bIsUpdated

    End Function


    ''' <summary>
    ''' Only ContractorId and ChangedBy are sent; every other property of prmContractor is ignored.
    ''' Commit, rollback and error-message handling match the other two write methods.
    ''' </summary>
    Public Function DeleteContractor(ByVal prmContractor As EC_Contractor, Optional ByRef strErrorMsg As String = "") As Boolean

        Dim params(1) As SqlParameter
        Dim bIsDeleted As Boolean = False

        Dim strConnectionString, strSPName As String
        strConnectionString = ConfigurationSettings.AppSettings("ConnectionString")
        strSPName = "SP_CAMS_SET_DELETE_CONTRACTOR"

        With prmContractor
            params(0) = New SqlParameter("@CONTRACTORID", SqlDbType.Int)
            params(0).Value = .ContractorId
            params(1) = New SqlParameter("@CHANGEDBY", SqlDbType.VarChar, 15)
            params(1).Value = .ChangedBy
        End With

        Dim cn As New SqlConnection(strConnectionString)
        cn.Open()
        Dim tx As SqlTransaction = cn.BeginTransaction
        Try
            SqlHelper.ExecuteNonQuery(tx, CommandType.StoredProcedure, strSPName, params)
            tx.Commit()
            bIsDeleted = True
        Catch ex As Exception
            tx.Rollback()
            bIsDeleted = False
            strErrorMsg = ex.Message
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return bIsDeleted

    End Function

End Class
