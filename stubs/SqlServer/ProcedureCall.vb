' SQL Server stand-in: an RPC request becomes a CALL of the MariaDB procedure of the same name, its
' parameters bound by name; result sets, output parameters and errors go back as TDS tokens.
Imports System.Data.Common
Imports System.Text
Imports MySqlConnector

Public Class RpcParameter
    Public Name As String
    Public Ordinal As Integer
    Public IsOutput As Boolean
    Public DataType As TdsType
    Public Value As Object
    Public IsBound As Boolean
    Public UserVariable As String

    Public ReadOnly Property BareName As String
        Get
            Return Name.TrimStart("@"c)
        End Get
    End Property
End Class

Partial Public Class TdsSession
    Private Const SelectCommand As Integer = &HC1

    ''' <summary>An RPC request: ALL_HEADERS (skipped: the connection's MariaDB session already holds
    ''' any transaction), the procedure name, option flags, then each parameter as name, status (bit 0:
    ''' output), TYPE_INFO and value, up to the end or a batch separator (0x80 and above).</summary>
    Private Sub RunProcedureCall(ByVal payload As Byte())
        Dim procedureName As String = String.Empty
        Try
            Dim reader As New TdsReader(payload)
            reader.Position = reader.ReadInt32()
            Dim nameLength As Integer = reader.ReadUInt16()
            If nameLength = &HFFFF Then Throw New NotSupportedException("The stand-in runs stored procedures called by name only.")
            procedureName = BareProcedureName(reader.ReadUnicode(nameLength))
            ' The option flags are skipped, so requests such as WITH RECOMPILE or no-metadata,
            ' which SQL Server honours, make no difference here.
            reader.ReadUInt16()

            Dim parameters As New List(Of RpcParameter)
            Do While Not reader.AtEnd AndAlso reader.Peek() < &H80
                Dim parameter As New RpcParameter With {.Ordinal = parameters.Count}
                With parameter
                    .Name = reader.ReadUnicode(reader.ReadByte())
                    .IsOutput = (reader.ReadByte() And 1) <> 0
                    .DataType = TdsType.Read(reader)
                    .Value = .DataType.ReadValue(reader)
                End With
                parameters.Add(parameter)
            Loop

            CallProcedure(procedureName, parameters)
            Dim returnValues As New TdsBuffer
            returnValues.WriteByte(&H79)
            ' The return status is always 0, whereas SQL Server sends the value of the procedure's
            ' RETURN statement.
            returnValues.WriteInt32(0)
            ' A parameter sent as output that the procedure declares IN comes back with the value
            ' the client sent. SQL Server refuses such a call with an error.
            For Each parameter As RpcParameter In parameters.FindAll(Function(p) p.IsOutput)
                WriteReturnValue(returnValues, parameter)
            Next
            output.WriteBytes(returnValues.ToArray())
            WriteDone(TokenDoneProc, DoneFinal, 0, 0)
        Catch ex As Exception
            Console.WriteLine("Connection {0}, {1}: {2}", processId, procedureName, ex.Message)
            WriteError(ex)
            WriteDone(TokenDoneProc, DoneError, 0, 0)
        End Try
    End Sub

    Private Shared Function BareProcedureName(ByVal name As String) As String
        Dim parts As String() = name.Split("."c)
        Return parts(parts.Length - 1).Trim("["c, "]"c, """"c, "`"c)
    End Function

    ''' <summary>Runs CALL with every procedure parameter in its place. OUT and INOUT parameters go
    ''' through user variables that are read back after the results.</summary>
    Private Sub CallProcedure(ByVal procedureName As String, ByVal parameters As List(Of RpcParameter))
        OpenMariaDb()
        Dim declaredParameters As List(Of KeyValuePair(Of String, String)) = ReadDeclaredParameters(procedureName)
        Dim assignments As New List(Of String)
        Dim arguments As New List(Of String)

        Using command As New MySqlCommand With {.Connection = mariaDb}
            For index As Integer = 0 To declaredParameters.Count - 1
                Dim declaredName As String = declaredParameters(index).Key
                ' Parameters are bound by name only. An unnamed parameter, which SQL Server binds
                ' by position, matches nothing, and the call fails.
                Dim parameter As RpcParameter = parameters.Find(Function(p) String.Equals(p.BareName, declaredName, StringComparison.OrdinalIgnoreCase))
                ' Every declared parameter must be supplied here, whereas SQL Server lets a caller
                ' leave out one that has a default value.
                If parameter Is Nothing Then
                    Throw New ArgumentException(String.Format("Procedure or function '{0}' expects parameter '@{1}', which was not supplied.", procedureName, declaredName))
                End If
                parameter.IsBound = True
                command.Parameters.AddWithValue("@pv" & index, parameter.Value)
                If declaredParameters(index).Value = "IN" Then
                    arguments.Add("@pv" & index)
                Else
                    assignments.Add(String.Format("@rv{0} = @pv{0}", index))
                    arguments.Add("@rv" & index)
                    parameter.UserVariable = "@rv" & index
                End If
            Next
            Dim unknownParameter As RpcParameter = parameters.Find(Function(p) Not p.IsBound)
            If unknownParameter IsNot Nothing Then
                Throw New ArgumentException(String.Format("{0} is not a parameter for procedure {1}.", unknownParameter.Name, procedureName))
            End If

            Dim sql As New StringBuilder
            If assignments.Count > 0 Then sql.Append("SET ").Append(String.Join(", ", assignments)).Append("; ")
            sql.Append("CALL `").Append(procedureName.Replace("`", "``")).Append("`(").Append(String.Join(", ", arguments)).Append(")")
            command.CommandText = sql.ToString()
            command.CommandTimeout = 0
            Using reader As MySqlDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then WriteResultSet(reader)
                Loop While reader.NextResult()
            End Using
        End Using

        Dim outputs As List(Of RpcParameter) = parameters.FindAll(Function(p) p.IsOutput AndAlso p.UserVariable IsNot Nothing)
        If outputs.Count = 0 Then Return
        Using command As New MySqlCommand("SELECT " & String.Join(", ", outputs.ConvertAll(Function(p) p.UserVariable)), mariaDb)
            Using reader As MySqlDataReader = command.ExecuteReader()
                reader.Read()
                For index As Integer = 0 To outputs.Count - 1
                    outputs(index).Value = reader.GetValue(index)
                Next
            End Using
        End Using
    End Sub

    ''' <summary>The procedure's parameters in order, each with its mode (IN, OUT or INOUT).</summary>
    Private Function ReadDeclaredParameters(ByVal procedureName As String) As List(Of KeyValuePair(Of String, String))
        Dim declaredParameters As New List(Of KeyValuePair(Of String, String))
        Const sql As String = "SELECT PARAMETER_NAME, PARAMETER_MODE FROM information_schema.PARAMETERS " &
            "WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @procedureName AND ROUTINE_TYPE = 'PROCEDURE' " &
            "AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION"
        Using command As New MySqlCommand(sql, mariaDb)
            command.Parameters.AddWithValue("@procedureName", procedureName)
            Using reader As MySqlDataReader = command.ExecuteReader()
                Do While reader.Read()
                    declaredParameters.Add(New KeyValuePair(Of String, String)(reader.GetString(0), reader.GetString(1).ToUpperInvariant()))
                Loop
            End Using
        End Using
        Return declaredParameters
    End Function

    ''' <summary>COLMETADATA, one ROW a row (each whole, sent on as packets fill), then DONEINPROC with the count.</summary>
    Private Sub WriteResultSet(ByVal reader As MySqlDataReader)
        Dim schema As IList(Of DbColumn) = reader.GetColumnSchema()
        Dim columnTypes(reader.FieldCount - 1) As TdsType
        output.WriteByte(&H81)
        output.WriteUInt16(reader.FieldCount)
        For index As Integer = 0 To reader.FieldCount - 1
            With schema(index)
                columnTypes(index) = TdsType.ForColumn(reader.GetFieldType(index), .ColumnSize.GetValueOrDefault(), .NumericPrecision.GetValueOrDefault(), .NumericScale.GetValueOrDefault())
            End With
            output.WriteInt32(0)
            output.WriteUInt16(1)
            columnTypes(index).WriteTypeInfo(output)
            output.WriteBVarChar(reader.GetName(index))
        Next

        Dim rowCount As Long = 0
        Do While reader.Read()
            Dim row As New TdsBuffer
            row.WriteByte(&HD1)
            For index As Integer = 0 To reader.FieldCount - 1
                columnTypes(index).WriteValue(row, reader.GetValue(index))
            Next
            output.WriteBytes(row.ToArray())
            rowCount += 1
            Flush(False)
        Loop
        WriteDone(TokenDoneInProc, DoneMore Or DoneCount, SelectCommand, rowCount)
    End Sub

    ''' <summary>RETURNVALUE: ordinal, name as sent, status 1 (output), user type, flags, then the
    ''' value in the type the client declared for it.</summary>
    Private Shared Sub WriteReturnValue(ByVal tokens As TdsBuffer, ByVal parameter As RpcParameter)
        With parameter
            tokens.WriteByte(&HAC)
            tokens.WriteUInt16(.Ordinal)
            tokens.WriteBVarChar(.Name)
            tokens.WriteByte(1)
            tokens.WriteInt32(0)
            tokens.WriteUInt16(1)
            .DataType.WriteTypeInfo(tokens)
            .DataType.WriteValue(tokens, .Value)
        End With
    End Sub
End Class
