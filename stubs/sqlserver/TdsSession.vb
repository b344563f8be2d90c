' Part of the SQL Server stand-in (see Program.vb): one client connection, with its own MariaDB
' connection, from PRELOGIN to the last request.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports MySqlConnector

Public Class TdsSession
    Private Const DoneFinal As Integer = 0, DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10, DoneAttention As Integer = &H20
    Private Const TokenDone As Byte = &HFD, TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF
    Private Const SelectCommand As Integer = &HC1

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly mariadb As String
    Private db As MySqlConnection
    Private packetSize As Integer = 4096

    Public Sub New(ByVal client As TcpClient, ByVal mariadb As String)
        Me.client = client
        Me.stream = client.GetStream()
        Me.mariadb = mariadb
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case 18 : Send(PreLoginReply())
                    Case 16 : If Not Login(message) Then Exit Do
                    Case 1 : Send(Batch(message))
                    Case 3 : Send(Rpc(message))
                    Case 6
                        Dim reply As New TdsWriter()
                        reply.Done(TokenDone, DoneAttention, 0, 0)
                        Send(reply.ToArray())
                    ' Any other message type, including the transaction manager requests SqlClient
                    ' sends for BeginTransaction, Commit and Rollback, is answered with an error,
                    ' where SQL Server would carry it out.
                    Case Else
                        Dim reply As New TdsWriter()
                        reply.Error(50000, "The SQL Server stand-in does not take TDS messages of type " & type)
                        reply.Done(TokenDone, DoneError, 0, 0)
                        Send(reply.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("connection dropped: " & ex.ToString())
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

#Region "packets"
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadFully(ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim n As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If n = 0 Then Return False
            offset += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of the negotiated size, the last marked end of message.
    ''' </summary>
    Private Sub Send(ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + n >= payload.Length
            ' The SPID bytes stay 0, where SQL Server puts the session's id.
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, n)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
    End Sub
#End Region

#Region "login"
    ' Options VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT, THREADID, MARS.
    Private Shared Function PreLoginReply() As Byte()
        Return New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                           15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    End Function

    ''' <summary>
    ''' Only the requested packet size and database are read: the user name and password are
    ''' ignored, so any login succeeds once MariaDB opens the database, unlike SQL Server, which
    ''' authenticates it.
    ''' </summary>
    Private Function Login(ByVal message As Byte()) As Boolean
        Dim request As New TdsReader(message)
        request.BaseStream.Position = 4
        request.ReadInt32()
        Dim wanted As Integer = request.ReadInt32()
        request.BaseStream.Position = 68
        Dim dbOffset As Integer = request.ReadUInt16()
        Dim dbLength As Integer = request.ReadUInt16()
        request.BaseStream.Position = dbOffset
        Dim database As String = request.UnicodeText(dbLength)

        Dim reply As New TdsWriter()
        Try
            db = New MySqlConnection(mariadb & ";Database=" & database & ";AllowUserVariables=true;GuidFormat=None")
            db.Open()
        Catch ex As Exception
            reply.Error(4060, "Cannot open database """ & database & """ requested by the login. " & ex.Message)
            reply.Done(TokenDone, DoneError, 0, 0)
            Send(reply.ToArray())
            Return False
        End Try
        If wanted >= 512 AndAlso wanted <= 32767 Then packetSize = wanted

        EnvChange(reply, 1, database, "master")
        Dim collation As New TdsWriter()
        collation.Write(CByte(7))
        collation.Write(CByte(5))
        collation.Write(TdsWriter.Collation)
        collation.Write(CByte(0))
        reply.Token(&HE3, collation)

        ' The acknowledgement carries a fixed TDS version and server version whatever the client
        ' asked for, where SQL Server answers with the version it negotiated and its own build.
        Dim ack As New TdsWriter()
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, 4})
        ack.BVarChar("Microsoft SQL Server")
        ack.Write(New Byte() {15, 0, 7, &HD0})
        reply.Token(&HAD, ack)

        EnvChange(reply, 4, packetSize.ToString(), "4096")
        reply.Done(TokenDone, DoneFinal, 0, 0)
        Send(reply.ToArray())
        Return True
    End Function

    Private Shared Sub EnvChange(ByVal reply As TdsWriter, ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Dim body As New TdsWriter()
        body.Write(type)
        body.BVarChar(newValue)
        body.BVarChar(oldValue)
        reply.Token(&HE3, body)
    End Sub
#End Region

#Region "requests"
    ''' <summary>
    ''' The batch text reaches MariaDB as written, apart from the procedure-call rewrite in
    ''' ToMariaDb, so it must be MariaDB SQL; T-SQL that SQL Server runs can fail here.
    ''' </summary>
    Private Function Batch(ByVal message As Byte()) As Byte()
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, headers, message.Length - headers)
        Dim reply As New TdsWriter()
        Dim command As New MySqlCommand(sql, db)
        Dim affected As Long = Execute(command, reply, TokenDone)
        If affected >= 0 Then reply.Done(TokenDone, DoneFinal Or DoneCount, 0, affected)
        Return reply.ToArray()
    End Function

    Private Class RpcParameter
        Public Name As String
        Public ByRefValue As Boolean
        Public Value As Object
        Public Type As Type
    End Class

    Private Function Rpc(ByVal message As Byte()) As Byte()
        Dim request As New TdsReader(message)
        request.BaseStream.Position = BitConverter.ToInt32(message, 0)
        Dim nameLength As Integer = request.ReadUInt16()
        Dim name As String
        If nameLength = &HFFFF Then
            name = If(request.ReadUInt16() = 10, "sp_executesql", "")
        Else
            name = request.UnicodeText(nameLength)
        End If
        name = Unquoted(name)
        request.ReadUInt16()

        Dim reply As New TdsWriter()
        Dim params As New List(Of RpcParameter)
        Try
            While Not request.AtEnd
                Dim p As New RpcParameter()
                p.Name = request.UnicodeText(request.ReadByte())
                p.ByRefValue = (request.ReadByte() And 1) = 1
                p.Value = request.TypedValue(p.Type)
                params.Add(p)
            End While
        Catch ex As NotSupportedException
            reply.Error(50000, ex.Message)
            reply.Done(TokenDoneProc, DoneError, 0, 0)
            Return reply.ToArray()
        End Try

        Dim command As New MySqlCommand("", db)
        Dim forced As Type() = Nothing
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            command.CommandText = CStr(params(0).Value)
            params.RemoveRange(0, Math.Min(2, params.Count))
        ElseIf name.Equals("sp_procedure_params_100_managed", StringComparison.OrdinalIgnoreCase) Then
            command.CommandText = ProcedureParamsQuery
            params = params.Take(1).ToList()
            params(0).Name = "@procedure_name"
            forced = {GetType(String), GetType(Short), GetType(Short), GetType(Integer), GetType(Short), GetType(Short), GetType(Integer)}
        Else
            command.CommandText = name
            command.CommandType = CommandType.StoredProcedure
        End If
        For Each p As RpcParameter In params
            Dim mp As New MySqlParameter(p.Name, p.Value)
            If p.ByRefValue Then mp.Direction = ParameterDirection.InputOutput
            command.Parameters.Add(mp)
        Next

        Dim affected As Long = Execute(command, reply, TokenDoneInProc, forced)
        If affected < 0 Then
            reply.Done(TokenDoneProc, DoneError, 0, 0)
            Return reply.ToArray()
        End If
        ' The return status is 0 for every call, where SQL Server returns the value of the
        ' procedure's RETURN statement.
        reply.Write(CByte(&H79))
        reply.Write(0)
        For i As Integer = 0 To params.Count - 1
            If Not params(i).ByRefValue Then Continue For
            Dim v As Object = command.Parameters(i).Value
            Dim type As Type = If(v Is Nothing OrElse IsDBNull(v), params(i).Type, v.GetType())
            Dim scale As Integer = If(TypeOf v Is Decimal, Decimal.GetBits(CDec(v))(3) >> 16 And &HFF, 0)
            reply.Write(CByte(&HAC))
            reply.Write(CUShort(i))
            reply.BVarChar(params(i).Name)
            reply.Write(CByte(1))
            reply.Write(0)
            reply.Write(CUShort(0))
            reply.TypeInfo(type, scale)
            reply.Value(type, scale, v)
        Next
        reply.Done(TokenDoneProc, DoneFinal Or DoneCount, 0, affected)
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Runs a command on MariaDB and writes its result sets, each closed by a done token, with the
    ''' column types given or else those MariaDB reports. Gives the rows the command changed, or
    ''' -1 after writing the MariaDB error.
    ''' </summary>
    Private Function Execute(ByVal command As MySqlCommand, ByVal reply As TdsWriter, ByVal doneToken As Byte, Optional ByVal forced As Type() = Nothing) As Long
        Dim results As New TdsWriter()
        Try
            If command.CommandType = CommandType.Text Then command.CommandText = ToMariaDb(command.CommandText)
            Using reader As MySqlDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then WriteResultSet(reader, results, doneToken, forced)
                Loop While reader.NextResult()
                reply.Write(results.ToArray())
                Return Math.Max(reader.RecordsAffected, 0)
            End Using
        Catch ex As MySqlException
            reply.Write(results.ToArray())
            reply.Error(ex.Number, ex.Message)
        Catch ex As Exception
            reply.Write(results.ToArray())
            reply.Error(50000, ex.Message)
        End Try
        If doneToken = TokenDone Then reply.Done(TokenDone, DoneError, 0, 0)
        Return -1
    End Function

    Private Shared Sub WriteResultSet(ByVal reader As MySqlDataReader, ByVal reply As TdsWriter, ByVal doneToken As Byte, ByVal forced As Type())
        Dim schema As System.Collections.ObjectModel.ReadOnlyCollection(Of Common.DbColumn) = reader.GetColumnSchema()
        Dim types(reader.FieldCount - 1) As Type
        Dim scales(reader.FieldCount - 1) As Integer
        reply.Write(CByte(&H81))
        reply.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = If(forced Is Nothing, reader.GetFieldType(i), forced(i))
            ' MariaDB's BIT(1) comes back as a number; SQL Server's bit is a Boolean.
            If schema(i).DataTypeName = "BIT" AndAlso schema(i).ColumnSize = 1 Then types(i) = GetType(Boolean)
            scales(i) = If(schema(i).NumericScale, 0)
            reply.Write(0)
            reply.Write(CUShort(1))
            reply.TypeInfo(types(i), scales(i))
            reply.BVarChar(reader.GetName(i))
        Next
        Dim rows As Long = 0
        While reader.Read()
            reply.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                reply.Value(types(i), scales(i), reader.GetValue(i))
            Next
            rows += 1
        End While
        reply.Done(doneToken, DoneMore Or DoneCount, SelectCommand, rows)
    End Sub

    ''' <summary>
    ''' A batch that is a procedure's name, alone or followed by its arguments, calls the procedure.
    ''' </summary>
    Private Function ToMariaDb(ByVal sql As String) As String
        Dim m As Match = Regex.Match(sql, "^\s*(?:exec(?:ute)?\s+)?([\w\.\[\]]+)\s*(.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return sql
        Dim name As String = Unquoted(m.Groups(1).Value)
        Dim lookup As New MySqlCommand("SELECT COUNT(*) FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_NAME = @name", db)
        lookup.Parameters.AddWithValue("@name", name)
        If Convert.ToInt32(lookup.ExecuteScalar()) = 0 Then Return sql
        ' Arguments are copied into the CALL text as they stand, so T-SQL named arguments such as
        ' @minAge = 30 are read by MariaDB as expressions, not bound by name as SQL Server would
        ' bind them.
        Return "CALL " & name & "(" & m.Groups(2).Value & ")"
    End Function

    ' "[dbo].[usp_x]" and "usp_x" both name the procedure usp_x.
    Private Shared Function Unquoted(ByVal name As String) As String
        Return name.Split("."c).Last().Trim("["c, "]"c)
    End Function

    ' What SqlCommandBuilder.DeriveParameters reads: @RETURN_VALUE first, then each parameter with
    ' its OLE DB direction (1 in, 2 in/out, 3 out, 4 return value) and its SqlDbType; no rows for a
    ' procedure that does not exist.
    Private Const ProcedureParamsQuery As String =
        "SELECT '@RETURN_VALUE' AS PARAMETER_NAME, 4 AS PARAMETER_TYPE, 8 AS MANAGED_DATA_TYPE, " &
        "NULL AS CHARACTER_MAXIMUM_LENGTH, 10 AS NUMERIC_PRECISION, 0 AS NUMERIC_SCALE, 0 AS ORDINAL_POSITION " &
        "FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE() AND ROUTINE_TYPE = 'PROCEDURE' AND ROUTINE_NAME = @procedure_name " &
        "UNION ALL SELECT CONCAT('@', PARAMETER_NAME), CASE PARAMETER_MODE WHEN 'IN' THEN 1 WHEN 'INOUT' THEN 2 ELSE 3 END, " &
        "CASE WHEN DATA_TYPE IN ('int', 'mediumint') THEN 8 WHEN DATA_TYPE = 'bigint' THEN 0 WHEN DATA_TYPE IN ('smallint', 'tinyint') THEN 16 " &
        "WHEN DATA_TYPE IN ('decimal', 'numeric') THEN 5 WHEN DATA_TYPE IN ('double', 'float', 'real') THEN 6 " &
        "WHEN DATA_TYPE IN ('datetime', 'timestamp', 'date') THEN 4 WHEN DATA_TYPE = 'bit' THEN 2 " &
        "WHEN DATA_TYPE LIKE '%blob' OR DATA_TYPE LIKE '%binary' THEN 21 ELSE 12 END, " &
        "CASE WHEN CHARACTER_MAXIMUM_LENGTH > 4000 THEN 0 ELSE CHARACTER_MAXIMUM_LENGTH END, NUMERIC_PRECISION, NUMERIC_SCALE, ORDINAL_POSITION " &
        "FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND ROUTINE_TYPE = 'PROCEDURE' AND SPECIFIC_NAME = @procedure_name AND ORDINAL_POSITION > 0 " &
        "ORDER BY ORDINAL_POSITION"
#End Region
End Class
