Imports System.Data.SqlClient
Imports System.Text
Imports System.Web

Public Class DataUtil

    ''' <summary>
    ''' Parameters collected by paramsAdd wait here until one of the Exec methods attaches them to a
    ''' command. Nothing empties the list after a run, so callers call paramsClear before building
    ''' the next command's parameters.
    ''' </summary>
    Private lParams As New List(Of SqlParameter)      ' set up a list for parameters
    ''' <summary>
    ''' Default connection string, read from the "Connection" app setting when the instance is
    ''' created. OpenConnection uses it only when Provider is empty.
    ''' </summary>
    Public sProvider = System.Configuration.ConfigurationSettings.AppSettings("Connection")
    Public strControlList As String
    Dim strProvider As String
    ''' <summary>
    ''' Connection for the command now running. OpenConnection replaces it on every call, and
    ''' CloseConnection sets it back to Nothing, so an instance works with one connection at a time.
    ''' </summary>
    Dim conObj As SqlConnection
    Private paWork As New ArrayList

    'for DES
    Dim sEncryptionKey As String = System.Configuration.ConfigurationSettings.AppSettings("EKey")
    Dim SVector As String = System.Configuration.ConfigurationSettings.AppSettings("V")
    ''' <summary>
    ''' Key and IV start empty and are rebuilt from the configured strings on each EncryptString or
    ''' DecryptString call.
    ''' </summary>
    Dim key() As Byte = {}
    Private IV() As Byte = {}

#Region "public"
    ''' <summary>
    ''' Empties the shared parameter list, recreating it first if it was set to Nothing. Call it
    ''' before each new set of paramsAdd calls.
    ''' </summary>
    Public Sub paramsClear()
        If lParams Is Nothing Then
            lParams = New List(Of SqlParameter)
        End If
        Call lParams.Clear()

    End Sub
    ''' <summary>
    ''' Builds one SqlParameter and appends it to the shared list. Any exception, such as a Nothing
    ''' name failing at StartsWith, is written to the page trace rather than thrown, so the
    ''' parameter is then silently left out.
    ''' </summary>
    Public Sub paramsAdd(ByVal name As String, ByVal stype As SqlDbType, ByVal val As Object, Optional ByVal output As Boolean = False, Optional ByVal outputSize As Integer = 0)
        Dim param As New SqlParameter
        Try

            ' The name is stored with a leading "@", so "id" and "@id" produce the same parameter.
            If Not name.StartsWith("@") Then name = "@" & name
            param.ParameterName = name
            param.SqlDbType = stype
            ' Output parameters are added as InputOutput with the given size, so they also send
            ' their value in. ExecOutput looks for this direction to find the value to return.
            If output Then
                param.Direction = System.Data.ParameterDirection.InputOutput
                param.Size = outputSize
            Else
                param.Direction = System.Data.ParameterDirection.Input
            End If
            ' Both Nothing and DBNull become DBNull.Value, which sends SQL NULL.
            If val Is Nothing Or IsDBNull(val) Then
                param.Value = DBNull.Value
            Else
                param.Value = val
            End If

            If lParams Is Nothing Then lParams = New List(Of SqlParameter)
            lParams.Add(param)
        Catch ex As Exception
            HttpContext.Current.Trace.Warn("paramsAdd", "Error (" & name & "): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Opens a connection and returns a reader over the results, or Nothing with strError set.
    ''' Because CloseConnection behaviour is requested, closing the returned reader also closes the
    ''' connection, so the caller must close it.
    ''' </summary>
    Public Function ExecDataReader(ByVal strQry As String, Optional ByRef strError As String = "") As SqlDataReader
        Dim drObj As SqlDataReader = Nothing
        Dim cmdObj As SqlCommand
        Dim i As Integer

        Try
            OpenConnection()

            cmdObj = New SqlCommand(strQry, conObj)
            cmdObj.CommandTimeout = 60

            ' qry starts with "sp_" or "usp" - stored proc
            If strQry.StartsWith("sp_") Or strQry.StartsWith("usp") Then
                ' Queued parameters are attached only when the name starts with "sp_" or "usp".
                ' Any other text runs as a plain SQL statement without them.
                cmdObj.CommandType = CommandType.StoredProcedure
                If lParams.Count > 0 Then
                    For i = 0 To lParams.Count - 1
                        cmdObj.Parameters.Add(lParams(i))
                    Next
                End If
            End If

            drObj = cmdObj.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            strError = ex.ToString
            ' On failure the connection is closed here, because no reader exists to close it
            ' later.
            CloseConnection()
        End Try
        Return drObj
    End Function
    ''' <summary>
    ''' Runs a stored procedure with the queued parameters and fills a new DataSet. Returns Nothing
    ''' and sets strError on failure.
    ''' </summary>
    Public Function ExecSPDataset(ByVal strQry As String, Optional ByRef strError As String = "") As DataSet
        Dim dsObj As DataSet
        Dim Command As SqlCommand
        Dim DataObj As SqlDataAdapter
        Dim i As Integer
        ' strError is reset on entry, so an empty value afterwards means success.
        strError = ""

        Try
            dsObj = New DataSet

            OpenConnection()

            Command = New SqlCommand(strQry, conObj)
            Command.CommandTimeout = 60
            ' The command is always treated as a stored procedure, whatever the name's prefix.
            Command.CommandType = CommandType.StoredProcedure

            If lParams.Count > 0 Then
                For i = 0 To lParams.Count - 1
                    Command.Parameters.Add(lParams(i))
                Next
            End If

            DataObj = New SqlDataAdapter(Command)
            DataObj.Fill(dsObj)

            ' The success path closes the connection itself before returning, because the close
            ' after the Try block is reached only on failure.
            CloseConnection()

            Return dsObj

        Catch ex As Exception
            strError = ex.ToString
        End Try
        CloseConnection()
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs a stored procedure and returns, as a string, the value of the last queued parameter
    ''' whose direction is Output or InputOutput. On any failure it returns "" and fills strError.
    ''' </summary>
    Public Function ExecOutput(ByVal strQry As String, Optional ByVal strOutput As String = "", Optional ByRef strError As String = "") As String
        Dim cmdObj As SqlCommand
        Dim dbValue As String = ""
        Dim i As Integer

        Try
            OpenConnection()

            cmdObj = New SqlCommand(strQry, conObj)
            cmdObj.CommandTimeout = 60
            cmdObj.CommandType = CommandType.StoredProcedure

            ' strOutput is passed ByVal, so whatever the caller passes is discarded and the caller
            ' never sees the name found below.
            strOutput = ""
            If lParams.Count > 0 Then
                For i = 0 To lParams.Count - 1
                    ' When several parameters are outputs, the later ones overwrite strOutput, so
                    ' the last one wins. With no output parameter, strOutput stays "" and the
                    ' lookup after execution throws, which lands in the Catch.
                    If lParams(i).Direction = ParameterDirection.Output Or lParams(i).Direction = ParameterDirection.InputOutput Then strOutput = lParams(i).ParameterName
                    cmdObj.Parameters.Add(lParams(i))
                Next
            End If

            cmdObj.ExecuteNonQuery()
            ' The output value can be read only after ExecuteNonQuery has completed.
            dbValue = cmdObj.Parameters.Item(strOutput).Value

        Catch ex As Exception
            strError = ex.ToString
            dbValue = ""
        End Try

        CloseConnection()

        Return dbValue
    End Function
    ''' <summary>
    ''' Runs a command that returns no rows. Returns True on success, or False with strError set.
    ''' </summary>
    Public Function ExecSP(ByVal strQry As String, Optional ByRef strError As String = "") As Boolean
        Dim cmdObj As SqlCommand
        Dim i As Integer

        Try
            OpenConnection()

            cmdObj = New SqlCommand(strQry, conObj)
            cmdObj.CommandTimeout = 60

            ' The same prefix rule as ExecDataReader applies: queued parameters are used only for
            ' names starting with "sp_" or "usp".
            If strQry.StartsWith("sp_") Or strQry.StartsWith("usp") Then
                cmdObj.CommandType = CommandType.StoredProcedure
                If lParams.Count > 0 Then
                    For i = 0 To lParams.Count - 1
                        cmdObj.Parameters.Add(lParams(i))
                    Next
                End If
            End If

            cmdObj.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            strError = ex.ToString
            Return False
        Finally
            ' Finally closes the connection on both the True and the False return paths.
            CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Untyped override for the connection string. When set to a non-empty value, OpenConnection
    ''' uses it instead of sProvider.
    ''' </summary>
    Public Property Provider()
        Get
            Provider = strProvider
        End Get
        Set(ByVal Value)
            strProvider = Value
        End Set
    End Property
    ''' <summary>
    ''' Creates and opens a fresh connection from Provider, or from sProvider when Provider is
    ''' empty, and stores it in conObj. Every Exec method calls this first.
    ''' </summary>
    Private Sub OpenConnection()
        ' Opens connection
        If Len(Provider) > 0 Then
            conObj = New SqlConnection(Provider)
        Else
            conObj = New SqlConnection(sProvider)
        End If
        conObj.Open()
    End Sub
    ''' <summary>
    ''' Returns a reader for a command without parameters. Closing the reader closes the connection.
    ''' </summary>
    Public Function ExecuteDataReader(ByVal strQry As String, Optional ByVal qrytype As String = "sp", Optional ByRef strError As String = "") As SqlDataReader
        Dim cmdObj As SqlCommand
        Dim drObj As SqlDataReader = Nothing

        Try
            OpenConnection()

            cmdObj = New SqlCommand(strQry, conObj)
            cmdObj.CommandTimeout = 60
            ' qrytype defaults to "sp", so a call that leaves it out always runs as a stored
            ' procedure. GetDataReader passes "" so that text queries stay text unless the name
            ' has an "sp_" or "usp" prefix.
            If strQry.StartsWith("sp_") Or strQry.StartsWith("usp") Or qrytype = "sp" Then cmdObj.CommandType = CommandType.StoredProcedure

            drObj = cmdObj.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            strError = ex.ToString
            CloseConnection()
        End Try
        Return drObj
    End Function
    ''' <summary>
    ''' Non-query version of ExecuteDataReader that reports success as a Boolean.
    ''' </summary>
    Private Function ExecuteDataReaderNR(ByVal strQry As String, Optional ByVal qrytype As String = "", Optional ByRef strError As String = "") As Boolean
        Dim cmdObj As SqlCommand

        ExecuteDataReaderNR = False
        Try
            OpenConnection()

            cmdObj = New SqlCommand(strQry, conObj)
            cmdObj.CommandTimeout = 60
            ' This prefix test requires "usp_" with the underscore, while the other methods accept
            ' any name beginning "usp".
            If Mid(strQry, 1, 3) = "sp_" Or Mid(strQry, 1, 4) = "usp_" Or qrytype = "sp" Then cmdObj.CommandType = CommandType.StoredProcedure
            cmdObj.ExecuteNonQuery()

            CloseConnection()
            ExecuteDataReaderNR = True
        Catch ex As Exception
            strError = ex.ToString
        End Try

        CloseConnection()

        Return ExecuteDataReaderNR
    End Function
    ''' <summary>
    ''' Runs a stored procedure whose parameters are discovered from the server, and fills them in
    ''' order from aWork. Returns a reader that closes the connection when the reader is closed.
    ''' </summary>
    Private Function ExecuteDataReaderSP(ByVal strQry As String, Optional ByVal aWork As ArrayList = Nothing, Optional ByRef strError As String = "") As SqlDataReader
        Dim cmdObj As SqlCommand
        Dim drObj As SqlDataReader = Nothing
        Dim i As Integer

        Try
            OpenConnection()

            cmdObj = New SqlCommand(strQry, conObj)
            cmdObj.CommandTimeout = 60
            cmdObj.CommandType = CommandType.StoredProcedure
            ' DeriveParameters asks the server for the procedure's parameter list, which costs an
            ' extra round trip. The first entry is the return value, which is why values start at
            ' index 1.
            SqlCommandBuilder.DeriveParameters(cmdObj)

            If aWork IsNot Nothing Then
                For i = 0 To aWork.Count - 1
                    ' aWork(i) goes to the procedure's (i+1)th declared parameter by position. For
                    ' example, aWork = {5, "x"} sets the first two declared parameters. Passing
                    ' more values than the procedure declares throws, and the Catch reports it in
                    ' strError.
                    cmdObj.Parameters.Item(i + 1).Value = aWork.Item(i)
                Next
            End If
            drObj = cmdObj.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            strError = ex.ToString
            CloseConnection()
        End Try
        Return drObj
    End Function
    ''' <summary>
    ''' Positional version of ExecOutput. Parameters are derived from the server, input values come
    ''' from aWork, and the value of the parameter named strOutput is returned as a string, or "" on
    ''' failure.
    ''' </summary>
    Public Function ExecuteSPOutput(ByVal strQry As String, Optional ByVal aWork As ArrayList = Nothing, Optional ByVal strOutput As String = "", Optional ByRef strError As String = "") As String
        Dim cmdObj As SqlCommand
        Dim dbValue As String
        Dim i As Integer

        Try
            OpenConnection()

            cmdObj = New SqlCommand(strQry, conObj)
            cmdObj.CommandTimeout = 60
            cmdObj.CommandType = CommandType.StoredProcedure
            SqlCommandBuilder.DeriveParameters(cmdObj)

            If aWork IsNot Nothing Then
                For i = 0 To aWork.Count - 1
                    ' Positions whose derived direction is Output are skipped. aWork still needs
                    ' an entry there, such as Nothing, so that later values line up with their
                    ' parameters.
                    If cmdObj.Parameters.Item(i + 1).Direction <> ParameterDirection.Output Then
                        cmdObj.Parameters.Item(i + 1).Value = aWork.Item(i)
                    End If
                Next
            End If

            cmdObj.ExecuteNonQuery()
            ' strOutput must match the derived parameter name, including its "@".
            dbValue = cmdObj.Parameters.Item(strOutput).Value

        Catch ex As Exception
            strError = ex.ToString
            dbValue = ""
        End Try

        CloseConnection()

        Return dbValue
    End Function
    ''' <summary>
    ''' Positional non-query runner behind ExecuteSP. It returns True only when execution finishes
    ''' without an exception.
    ''' </summary>
    Private Function ExecuteSPData(ByVal StrQry As String, Optional ByVal awork As ArrayList = Nothing, Optional ByRef strError As String = "") As Boolean
        Dim cmdObj As SqlCommand
        Dim i As Integer

        ExecuteSPData = False
        Try
            OpenConnection()
            cmdObj = New SqlCommand(StrQry, conObj)
            cmdObj.CommandTimeout = 60
            cmdObj.CommandType = CommandType.StoredProcedure
            SqlCommandBuilder.DeriveParameters(cmdObj)

            If awork IsNot Nothing Then
                For i = 0 To awork.Count - 1
                    cmdObj.Parameters.Item(i + 1).Value = awork.Item(i)
                Next
            End If

            cmdObj.ExecuteNonQuery()

            ExecuteSPData = True
        Catch ex As Exception
            strError = ex.ToString
        End Try

        CloseConnection()
    End Function
    ''' <summary>
    ''' Runs raw SQL text without parameters and reports success, with the error text in strError.
    ''' </summary>
    Private Function ExecuteQueryData(ByVal StrQry As String, Optional ByRef strError As String = "") As Boolean
        Dim cmdObj As SqlCommand

        ExecuteQueryData = False
        Try
            OpenConnection()

            cmdObj = New SqlCommand(StrQry, conObj)
            cmdObj.CommandTimeout = 60
            cmdObj.ExecuteNonQuery()

            ExecuteQueryData = True
        Catch ex As Exception
            strError = ex.ToString
        End Try

        CloseConnection()
    End Function
    ''' <summary>
    ''' Public entry to ExecuteQueryData.
    ''' </summary>
    Public Function ExecuteQuery(ByVal qry As String, Optional ByRef strError As String = "") As Boolean
        ExecuteQuery = ExecuteQueryData(qry, strError)
    End Function
    ''' <summary>
    ''' Appends positional placeholders to strQry and fills a DataSet table named strTable. Returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function ExecuteSPDataset(ByVal strQry As String, ByVal strTable As String, Optional ByVal aWork As ArrayList = Nothing, Optional ByRef strError As String = "") As DataSet
        Dim DataObj As SqlDataAdapter
        Dim dsObj As DataSet
        Dim i As Integer
        Dim strValue As String
        Dim strSQLValue As String = ""

        Try
            dsObj = New DataSet

            OpenConnection()

            If aWork IsNot Nothing Then
                For i = 0 To aWork.Count - 1
                    ' Placeholders are numbered from zero. With three values the text gets "
                    ' @p0,@p1,@p2" appended, and with no values only a trailing space.
                    strValue = "@p" & i
                    If Len(strSQLValue) > 0 Then
                        strSQLValue = strSQLValue & "," & strValue
                    Else
                        strSQLValue = strValue
                    End If
                Next
            End If
            ' The command is plain text. A bare procedure name such as "usp_x @p0,@p1" still runs
            ' as the first statement of a T-SQL batch, because SQL Server then treats it as an
            ' EXEC.
            strQry = strQry & " " & strSQLValue

            DataObj = New SqlDataAdapter(strQry, conObj)
            If aWork IsNot Nothing Then
                For i = 0 To aWork.Count - 1
                    ' Nothing items are sent as DBNull.Value. The SQL type is inferred from each
                    ' value's .NET type.
                    DataObj.SelectCommand.Parameters.AddWithValue("@p" & i, If(aWork(i), DBNull.Value))
                Next
            End If
            DataObj.Fill(dsObj, strTable)

            CloseConnection()
            Return dsObj
        Catch ex As Exception
            strError = ex.ToString
        End Try
        CloseConnection()
        Return Nothing
    End Function
    ''' <summary>
    ''' True when the value's text parses as a plain decimal number. With only AllowDecimalPoint,
    ''' "12.50" passes but "-1", "1,000" and "$5" fail, and the decimal separator follows the
    ''' current culture.
    ''' </summary>
    Private Function IsCurrency(ByVal value As Object) As Boolean
        IsCurrency = False
        Try
            Dim val As Double = [Double].Parse(value.ToString(), System.Globalization.NumberStyles.AllowDecimalPoint)
            IsCurrency = True
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Makes a T-SQL string literal. For example, O'Brien becomes 'O''Brien'.
    ''' </summary>
    Private Function ConvertQuotes(ByVal strWork) As String
        ' double any single quotes
        strWork = Replace(strWork, "'", "''")

        ConvertQuotes = "'" & strWork & "'"
    End Function
    ''' <summary>
    ''' Fills a DataSet table named strTblName from SQL text. Returns Nothing and sets strError on
    ''' failure. qrytype has no effect here.
    ''' </summary>
    Public Function GetDataSetQry(ByVal strQry As String, ByVal strTblName As String, Optional ByVal qrytype As String = "", Optional ByRef strError As String = "") As DataSet
        Dim dsObj As DataSet
        Dim DataObj As SqlDataAdapter

        Try
            dsObj = New DataSet
            OpenConnection()

            DataObj = New SqlDataAdapter(strQry, conObj)
            DataObj.Fill(dsObj, strTblName)
            CloseConnection()
            Return dsObj
        Catch ex As Exception
            strError = ex.ToString
        End Try

        CloseConnection()
        Return Nothing
    End Function
    ''' <summary>
    ''' Forwards to GetDataSetQry with the same arguments.
    ''' </summary>
    Function GetValueDataSet(ByVal qry As String, ByVal tablename As String, Optional ByVal qrytype As String = "", Optional ByRef strError As String = "") As DataSet
        GetValueDataSet = GetDataSetQry(qry, tablename, qrytype, strError)
    End Function
    ''' <summary>
    ''' Closes conObj only if it exists and is open, then drops the reference. Any exception is
    ''' swallowed, so calling it again, or with no connection, returns quietly.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            If Not conObj Is Nothing And conObj.State = ConnectionState.Open Then
                conObj.Close()
                conObj = Nothing
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Converts a field value to Boolean, returning DefaultValue only for DBNull.
    ''' </summary>
    Public Function GetBoolean(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean

        ' Return DefaultValue if value is null
        If Not IsDBNull(Value) Then
            ' CBool returns True for non-zero numbers and "True", and False for zero, "False" and
            ' Nothing. Other strings throw.
            If CBool(Value) Then
                GetBoolean = True
            Else
                GetBoolean = False
            End If
        Else
            GetBoolean = DefaultValue
        End If

    End Function
    ''' <summary>
    ''' Sends one message through SMTP and returns True on success. Every failure is written to the
    ''' page trace and reported as False instead of being thrown.
    ''' </summary>
    Private Function SendMailBCC(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String, Optional ByVal strBcc As String = "", Optional ByVal strAttach As String = "", Optional ByVal strTypeofMail As String = "") As Boolean
        Dim mObj As New System.Net.Mail.MailMessage
        Dim myAtt As System.Net.Mail.Attachment
        Dim aTo As String()
        Dim i As Integer
        Dim smtpLoc As String
        Dim myMail As New Net.Mail.SmtpClient

        SendMailBCC = False

        ' strFrom & strTo are required
        If strFrom = "" Or strTo = "" Then
            HttpContext.Current.Trace.Warn("sendMail", "Error sending mail. You must have 'FROM' and 'TO' email address")
            Return False
        End If

        Try
            mObj.From = New Net.Mail.MailAddress(strFrom)

            ' build array of sendto addresses and add to Mail object
            If InStr(strTo, ";") <> 0 Then
                aTo = strTo.Split(";")
                For i = 0 To aTo.GetUpperBound(0)
                    If Len(Trim(aTo(i))) > 0 Then mObj.To.Add(aTo(i))
                Next i
            Else
                mObj.To.Add(strTo)
            End If

            mObj.Subject = strSubject
            mObj.Body = strBody


            ' set up email client using the web.config file
            smtpLoc = System.Configuration.ConfigurationManager.AppSettings("SMTPIP")
            ' A missing SMTPIP setting comes back as Nothing, which also equals "" in VB, so both
            ' cases fall back to localhost.
            If smtpLoc = "" Then smtpLoc = "localhost"

            myMail.Host = smtpLoc

            ' Only "html" makes the body HTML. Any other value leaves the message's default
            ' plain-text setting.
            If strTypeofMail = "" Or strTypeofMail = "text" Then
                mObj.IsBodyHtml = False
            ElseIf strTypeofMail = "html" Then
                mObj.IsBodyHtml = True
            End If

            ' bcc
            If Len(strBcc) > 0 Then
                ' The Bcc string goes to MailAddressCollection.Add, which accepts several
                ' comma-separated addresses in one string.
                mObj.Bcc.Add(strBcc)
            End If

            ' attach file
            If Len(strAttach) > 0 Then
                ' strAttach is a file path. The file is opened when the attachment is built, so a
                ' bad path goes to the outer Catch.
                myAtt = New System.Net.Mail.Attachment(strAttach)
                mObj.Attachments.Add(myAtt)
            End If

            ' The inner Try keeps send failures apart so that their trace can include the parsed
            ' From and To addresses.
            Try
                myMail.Send(mObj)
                SendMailBCC = True
            Catch exp As Exception
                HttpContext.Current.Trace.Warn("sendMail", "Error sending mail. Make sure you are using a valid SMTPIP in your web.config file! ... " & exp.Message & "; " & exp.StackTrace)
                HttpContext.Current.Trace.Warn("sendMail", "Host: " & myMail.Host & ", From: " & mObj.From.ToString & ", To: " & mObj.To.ToString & ", Subject=" & mObj.Subject)
                SendMailBCC = False
            End Try
        Catch ex As Exception
            HttpContext.Current.Trace.Warn("sendMail", "Error sending mail. Make sure you are using a valid SMTPIP in your web.config file! ... " & ex.Message & "; " & ex.StackTrace)
            HttpContext.Current.Trace.Warn("sendMail", "Host: " & myMail.Host & ", From: " & strFrom & ", To: " & strTo & ", Subject=" & strSubject)
            SendMailBCC = False
        End Try

        mObj.Dispose()
        myAtt = Nothing
        mObj = Nothing
        myMail = Nothing
        Return SendMailBCC
    End Function
    ''' <summary>
    ''' Public sender with CC support. Unlike SendMailBCC, only the Send call is guarded, so a bad
    ''' From, To, CC, BCC or attachment path throws to the caller. A failed send returns False
    ''' without a trace.
    ''' </summary>
    Public Function SendMail(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String, Optional ByVal strBcc As String = "", Optional strcc As String = "", Optional ByVal strAttach As String = "", Optional ByVal strTypeofMail As String = "") As Boolean
        Dim mObj As New System.Net.Mail.MailMessage
        Dim myAtt As System.Net.Mail.Attachment
        Dim aTo As String()
        Dim i As Integer
        Dim smtpLoc As String
        Dim myMail As Net.Mail.SmtpClient


        SendMail = False

        ' An empty or malformed strFrom throws here, before any sending starts.
        mObj.From = New Net.Mail.MailAddress(strFrom)

        ' build array of sendto addresses and add to Mail object
        If InStr(strTo, ";") <> 0 Then
            aTo = strTo.Split(";"c)
            For i = 0 To aTo.GetUpperBound(0)
                If Len(Trim(aTo(i))) > 0 Then mObj.To.Add(aTo(i))
            Next i
        Else
            mObj.To.Add(strTo)
        End If

        mObj.Subject = strSubject
        mObj.Body = strBody

        ' set up email client using the web.config file
        myMail = New Net.Mail.SmtpClient
        smtpLoc = System.Configuration.ConfigurationManager.AppSettings("SMTPIP")
        If smtpLoc = "" Then smtpLoc = "localhost"
        myMail.Host = smtpLoc

        If strTypeofMail = "" Or strTypeofMail = "text" Then
            mObj.IsBodyHtml = False
        ElseIf strTypeofMail = "html" Then
            mObj.IsBodyHtml = True
        End If

        ' bcc
        If Len(strBcc) > 0 Then
            mObj.Bcc.Add(strBcc)
        End If
        If Len(strcc) > 0 Then
            mObj.CC.Add(strcc)
        End If
        ' attach file
        If Len(strAttach) > 0 Then
            myAtt = New System.Net.Mail.Attachment(strAttach)
            mObj.Attachments.Add(myAtt)
        End If

        ' Send runs synchronously and blocks until the SMTP server answers or fails.
        Try
            myMail.Send(mObj)
            SendMail = True
        Catch ex As Exception
            SendMail = False
        End Try

        mObj.Dispose()
        myAtt = Nothing
        mObj = Nothing
        Return SendMail
    End Function
    Public Function ValidateEmail(ByVal strEmail As String) As Boolean
        Dim email As New RegularExpressions.Regex("(?<user>[^@]+)@(?<host>.+)")
        Dim match As RegularExpressions.Match = email.Match(strEmail)

        Return match.Success
    End Function
    ''' <summary>
    ''' Returns the card brand name for a number that passes ValidCard, or Nothing when it fails or
    ''' no brand rule below matches.
    ''' </summary>
    Public Function ValidateCCNumber(ByVal CCNumber As String) As String
        Dim intCCType As Integer
        Dim strCCNumber As String = CCNumber
        Dim strCardType As String = Nothing

        ' Spaces and dashes are removed first, so "4111 1111-1111 1111" is checked as
        ' 4111111111111111.
        If strCCNumber IsNot Nothing Then strCCNumber = strCCNumber.Replace(" ", "").Replace("-", "")

        ' validate winning cc number
        If ValidCard(strCCNumber) = False Then Return Nothing

        ' MasterCard
        If Len(strCCNumber) = 16 Then
            intCCType = Val(Mid(strCCNumber, 1, 2))
            If intCCType >= 51 And intCCType <= 55 Then strCardType = "MasterCard"
        End If

        ' VISA
        If Len(strCCNumber) >= 13 And Len(strCCNumber) <= 16 Then
            ' Each later rule overwrites strCardType, so the last matching rule decides. A
            ' 16-digit 6011 number is reported as Discover because that rule comes last.
            intCCType = Val(Mid(strCCNumber, 1, 1))
            If intCCType = 4 Then strCardType = "Visa"
        End If

        ' AMERICAN EXPRESS
        If Len(strCCNumber) = 15 Then
            intCCType = Val(Mid(strCCNumber, 1, 2))
            If intCCType = 34 Or intCCType = 37 Then strCardType = "American Express"
        End If

        ' DISCOVER
        If Len(strCCNumber) = 16 Then
            intCCType = Val(Mid(strCCNumber, 1, 4))
            If intCCType = 6011 Then strCardType = "Discover"
        End If

        ' Numbers that ValidCard accepts with prefixes not listed here, such as 14-digit 36
        ' numbers, return Nothing.
        Return strCardType
    End Function
    ''' <summary>
    ''' Checks the length against the prefix, then applies the Luhn mod-10 checksum. Prefixes are
    ''' strings compared with numbers, so VB converts them to numbers before comparing.
    ''' </summary>
    Private Function ValidCard(ByVal CardNumber As String) As Boolean
        Dim aMult() As Integer
        Dim intValue As Integer
        Dim intCnt As Integer
        Dim intCurr As Integer
        Dim intTotSum As Integer

        ' Assume no error.
        ValidCard = False
        ' First make sure it's numeric.
        If Not IsNumeric(CardNumber) Then Exit Function

        ' Now check for the beginning numbers and the length.
        ' American Express Enroute also has the same number
        ' but 15 digits instead of 14.
        If Left(CardNumber, 4) = 2131 Or Left(CardNumber, 4) = 1800 Then
            If Len(CardNumber) = 15 Then
            Else : Exit Function
            End If
            ' Enroute has 15 digits, so assume it's an enroute #.
        ElseIf Left(CardNumber, 4) = 2149 Or Left(CardNumber, 4) = 2014 Then
            ' For these prefixes, 15 digits return True right away and skip the checksum below.
            If Len(CardNumber) <> 15 Then Exit Function
            ValidCard = True : Exit Function
        ElseIf Left(CardNumber, 4) = 6011 Then
            If Len(CardNumber) = 16 Then
            Else : Exit Function
            End If
        ElseIf Left(CardNumber, 3) >= 300 And Left(CardNumber, 3) <= 305 Or _
            Left(CardNumber, 2) = 36 Or Left(CardNumber, 2) = 38 Then
            If Len(CardNumber) = 14 Then
            Else : Exit Function
            End If
        ElseIf Left(CardNumber, 2) = 34 Or Left(CardNumber, 2) = 37 Then
            If Len(CardNumber) = 15 Then
            Else : Exit Function
            End If
        ElseIf Left(CardNumber, 2) >= 51 And Left(CardNumber, 2) <= 55 Then
            If Len(CardNumber) = 16 Then
            Else : Exit Function
            End If
        ElseIf Left(CardNumber, 1) = 4 Then
            If Len(CardNumber) = 13 Or Len(CardNumber) = 16 Then
            Else : Exit Function
            End If
        ElseIf Left(CardNumber, 1) = 3 Then
            If Len(CardNumber) = 16 Then
                ' Has 16 digits.
            Else : Exit Function
            End If
        Else
            Exit Function
        End If

        ' As of now don't check DC cards until I know more about them.
        ' Main validation here using MOD 10 algorithm

        ' Setup validation array.
        ReDim aMult(Len(CardNumber))
        ' Multiply every other digit by 2.
        For intCnt = Len(CardNumber) - 1 To 1 Step -2
            ' aMult has one slot per position plus slot 0. Counting back from the next-to-last
            ' digit, every second digit is doubled and stored at its 1-based position.
            intValue = Mid(CardNumber, intCnt, 1) * 2
            aMult(intCnt) = intValue
        Next
        intTotSum = 0
        ' Sum every other digits.
        If Len(CardNumber) Mod 2 = 0 Then
            ' An even length starts the sum at position 2 and an odd length at position 1, so the
            ' last digit is always summed undoubled.
            intCurr = 2
        Else : intCurr = 1
        End If
        For intCnt = intCurr To Len(CardNumber) Step 2
            ' To handle values greater than 10, simply add digits
            ' ie. 16 => 7.
            intTotSum = intTotSum + Mid(CardNumber, intCnt, 1)
            ' Each undoubled digit is paired with the doubled digit just before it. On odd
            ' lengths, the first pairing reads slot 0, which stays 0.
            intValue = aMult(intCnt - 1)
            If intValue < 10 Then
                intTotSum = intTotSum + intValue
            Else
                ' Doubled values run from 10 to 18 here, so adding the two characters gives the
                ' digit sum. For example, 16 gives 1+6=7. For 4111111111111111, the doubled digits
                ' sum to 8+2×7=22 and the undoubled ones to 8, giving 30, so the number is valid.
                intTotSum = intTotSum + Left(CStr(intValue), 1) + Right(CStr(intValue), 1)
            End If
        Next
        ' If fully divisible by 10
        If intTotSum Mod 10 = 0 Then ValidCard = True
    End Function
#End Region

#Region "SP"


    ''' <summary>
    ''' Queues a JavaScript alert for the page. Because the startup-script key is always "Alert",
    ''' only the first alert registered for a page in a request is emitted.
    ''' </summary>
    Public Sub showAlertBox(ByVal Page As Web.UI.Page, ByVal strAlert As String)
        If Len(strAlert) > 0 Then
            ' Single quotes are removed so the text cannot end the quoted JavaScript string. For
            ' example, "It's done" shows as "Its done".
            strAlert = strAlert.Replace("'", "")
            Page.ClientScript.RegisterStartupScript(GetType(String), "Alert", "<script language=javascript>alert('" & strAlert & "');</script>")
        End If
    End Sub
    ''' <summary>
    ''' Reverses EncryptString: Base64 to DES-CBC decryption to UTF-8 text. On any error it returns
    ''' the exception's message instead of throwing, so callers cannot tell that text from real
    ''' plaintext.
    ''' </summary>
    Public Function DecryptString(ByVal stringToDecrypt As String) As String
        Dim inputByteArray(stringToDecrypt.Length) As Byte
        Try
            ' DES needs an 8-byte key and IV. Only the first eight characters of each setting are
            ' used, so these bytes are 8 long only when those characters are single-byte in UTF-8.
            key = System.Text.Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            IV = System.Text.Encoding.UTF8.GetBytes(Left(SVector, 8))

            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
            Return encoding.GetString(ms.ToArray())
        Catch e As Exception
            Return e.Message
        End Try
    End Function
    ''' <summary>
    ''' Encrypts UTF-8 text with DES using the configured key and IV, and returns Base64. Errors
    ''' return the exception message in place of ciphertext.
    ''' </summary>
    Public Function EncryptString(ByVal stringToEncrypt As String) As String
        Try
            key = System.Text.Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            IV = System.Text.Encoding.UTF8.GetBytes(Left(SVector, 8))

            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim inputByteArray() As Byte
            inputByteArray = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            ' Base64 output survives storage or transport as text. DecryptString with the same
            ' settings returns the original string.
            Return Convert.ToBase64String(ms.ToArray())

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Public wrapper around ExecuteDataReaderSP. When strError has any text, the procedure name
    ''' and " ERROR" are appended with no separator. The caller must close the returned reader to
    ''' release the connection.
    ''' </summary>
    Public Function GetDataReaderSP(ByVal strSP As String, Optional ByVal aWork As ArrayList = Nothing, Optional ByRef strError As String = "") As SqlDataReader
        Try
            GetDataReaderSP = ExecuteDataReaderSP(strSP, aWork, strError)
        Catch ex As Exception
            GetDataReaderSP = Nothing
            strError += " EXCEPTION: " & ex.ToString
        End Try
        If Len(strError) > 0 Then strError += strSP & " ERROR"

    End Function
    Public Function GetDataReader(ByVal strQry As String, Optional ByRef strError As String = "") As SqlDataReader
        Try
            ' Passing "" as qrytype makes the text run as a plain query unless it starts with
            ' "sp_" or "usp". Queued parameters are not used.
            Return ExecuteDataReader(strQry, "", strError)
        Catch ex As Exception
            strError += " EXCEPTION: " & ex.ToString
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Positional wrapper over ExecuteSPDataset. Results are in a table named "data", and strError
    ''' gets the procedure name suffix when non-empty.
    ''' </summary>
    Public Function GetDataSetSP(ByVal strSP As String, Optional ByVal aWork As ArrayList = Nothing, Optional ByRef strError As String = "") As DataSet

        Try
            GetDataSetSP = ExecuteSPDataset(strSP, "data", aWork, strError)
        Catch ex As Exception
            GetDataSetSP = Nothing
            strError += " EXCEPTION: " & ex.ToString
        End Try

        If Len(strError) > 0 Then strError += strSP & " ERROR"
        CloseConnection()
    End Function
    ''' <summary>
    ''' Positional wrapper over ExecuteSPOutput. Returns the named output value as text, or "" on
    ''' failure.
    ''' </summary>
    Public Function GetDataOutput(ByVal strSP As String, ByVal strOutput As String, Optional ByVal aWork As ArrayList = Nothing, Optional ByRef strError As String = "") As String
        Dim value As String = ""

        Try
            value = ExecuteSPOutput(strSP, aWork, strOutput, strError)
        Catch ex As Exception
            strError += " EXCEPTION: " & ex.ToString
        End Try

        If Len(strError) > 0 Then strError += strSP & " ERROR"
        Return value
    End Function
    ''' <summary>
    ''' Runs a procedure with positional values and returns True only if execution succeeded and
    ''' strError is empty afterwards.
    ''' </summary>
    Public Function ExecuteSP(ByVal strSP As String, Optional ByVal aWork As ArrayList = Nothing, Optional ByRef strError As String = "") As Boolean
        ExecuteSP = True
        Try
            If Not ExecuteSPData(strSP, aWork, strError) Then ExecuteSP = False
        Catch ex As Exception
            strError += " EXCEPTION ERROR: " & ex.ToString
            ExecuteSP = False
        End Try
        ' Because strError is ByRef and only appended to, text already in it on entry also makes
        ' the result False.
        If Len(strError) > 0 Then
            ExecuteSP = False
            strError += strSP & " ERROR"
        End If

        CloseConnection()
        Return ExecuteSP
    End Function
    ''' <summary>
    ''' Queues client script that focuses the control by its rendered ClientID. Only one script with
    ''' the "FocusScript" key is emitted per page.
    ''' </summary>
    Private Sub SetFocus(ByVal Page As System.Web.UI.Page, ByVal ctrl As System.Web.UI.Control)
        Dim strScript As String = "<script language='javascript'>" & _
        "document.getElementById('" + ctrl.ClientID + "').focus();</script>"

        Page.ClientScript.RegisterStartupScript(GetType(String), "FocusScript", strScript)
    End Sub
#End Region

#Region "helper"
    ''' <summary>
    ''' Writes the queued parameters, with their direction, to the page trace. When none are queued,
    ''' it writes the positional values in alist instead.
    ''' </summary>
    Public Sub showParameters(ByVal spname As String, Optional ByVal alist As ArrayList = Nothing)
        Dim strOutput As String
        Dim i As Integer

        HttpContext.Current.Trace.Warn(spname & ": PARAMETERS")
        If lParams.Count > 0 Then
            HttpContext.Current.Trace.Warn("[parameters.count=" & lParams.Count & "]")
            For i = 0 To lParams.Count - 1
                strOutput = ""
                If lParams(i).Direction = ParameterDirection.Output Then strOutput = "  - OUT" Else If lParams(i).Direction = ParameterDirection.InputOutput Then strOutput = "  - IN/OUT"
                HttpContext.Current.Trace.Warn(lParams(i).ParameterName, NotNull(lParams(i).Value) & strOutput)
            Next
        ElseIf alist IsNot Nothing Then
            For i = 0 To alist.Count - 1
                HttpContext.Current.Trace.Warn(i, NotNull(alist(i)))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Shared helper that turns Nothing, DBNull, an empty string or any conversion error into
    ''' DefaultIfNull, and any other value into its ToString. For example, NotNull(DBNull.Value,
    ''' "n/a") gives "n/a", and NotNull(5) gives "5".
    ''' </summary>
    Public Shared Function NotNull(ByVal Value As Object, Optional ByVal DefaultIfNull As String = "") As String

        NotNull = ""
        Try
            If Value Is Nothing Then
                NotNull = DefaultIfNull
                Exit Function
            End If
            If Not IsDBNull(Value) Then
                If Len(Value) = 0 Then
                    NotNull = DefaultIfNull
                    Exit Function
                End If
                If Len(Value) = 0 Then
                    NotNull = DefaultIfNull
                    Exit Function
                End If

                NotNull = Value.ToString
            Else
                NotNull = DefaultIfNull
            End If

        Catch ex As Exception
            HttpContext.Current.Trace.Warn("notNull", "error: " & ex.Message & "; " & ex.StackTrace)
            NotNull = DefaultIfNull
        End Try
    End Function
    ''' <summary>
    ''' Instance version of NotNull without error trapping. Nothing and "" have length 0 and return
    ''' DefaultIfNull converted with CStr, as DBNull does. Any other value is converted to a string.
    ''' </summary>
    Public Function Nz(ByVal Value, Optional ByVal DefaultIfNull = "") As String
        Nz = ""
        If Not IsDBNull(Value) Then
            If Len(Value) = 0 Then
                Nz = CStr(DefaultIfNull)
            Else
                If Len(Value) = 0 Then
                    Nz = CStr(DefaultIfNull)
                Else
                    Nz = Value
                End If
            End If
        Else
            Nz = CStr(DefaultIfNull)
        End If
    End Function
    ''' <summary>
    ''' Records an issue in the log table through usp_updateLogs. The Boolean result and error text
    ''' are discarded, so a failed write is not reported.
    ''' </summary>
    Public Shared Sub writeLog(ByVal issue As String, ByVal location As String)
        ' A new instance keeps the log call's parameters out of any list a caller is still
        ' building.
        Dim objUtil As New DataUtil
        With objUtil
            .paramsClear()
            .paramsAdd("issue", SqlDbType.VarChar, issue)
            .paramsAdd("location", SqlDbType.VarChar, location)
            ' The "usp" prefix makes ExecSP run this as a stored procedure with the two queued
            ' parameters.
            .ExecSP("usp_updateLogs")
        End With
    End Sub
#End Region


End Class
