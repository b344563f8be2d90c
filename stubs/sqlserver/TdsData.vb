' Part of the SQL Server stand-in (see Program.vb): TDS tokens and values, written to a reply and
' read from a request.
Imports System.Globalization
Imports System.Numerics

Public Class TdsWriter
    Inherits BinaryWriter

    ' SQL_Latin1_General_CP1_CI_AS: code page 1252, the collation of every character value sent.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    ' Day 0 of SQL Server's datetime.
    Public Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Public Sub New()
        MyBase.New(New MemoryStream(), Encoding.Unicode)
    End Sub

    Public Function ToArray() As Byte()
        Return DirectCast(BaseStream, MemoryStream).ToArray()
    End Function

    Public Sub BVarChar(ByVal text As String)
        Write(CByte(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub UsVarChar(ByVal text As String)
        Write(CUShort(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        Write(token)
        Write(CUShort(status))
        Write(CUShort(command))
        Write(count)
    End Sub

    Public Sub [Error](ByVal number As Integer, ByVal message As String)
        Dim body As New TdsWriter()
        body.Write(number)
        body.Write(CByte(1))
        body.Write(CByte(16))
        body.UsVarChar(message)
        body.BVarChar("stub")
        body.BVarChar("")
        body.Write(1)
        Token(&HAA, body)
    End Sub

    ''' <summary>
    ''' A token whose body is preceded by its length in bytes.
    ''' </summary>
    Public Sub Token(ByVal type As Byte, ByVal body As TdsWriter)
        Dim bytes As Byte() = body.ToArray()
        Write(type)
        Write(CUShort(bytes.Length))
        Write(bytes)
    End Sub

    ''' <summary>
    ''' TYPE_INFO for values of a .NET type: nullable int, bit, float, decimal and datetime, and
    ''' nvarchar(max) or varbinary(max) for the rest.
    ''' </summary>
    Public Sub TypeInfo(ByVal type As Type, ByVal scale As Integer)
        ' The TYPE_INFO follows the .NET type of the values, not a declared column: each string
        ' goes out as nvarchar(max) and each decimal with precision 38, where SQL Server sends the
        ' column's own type, length and precision.
        Select Case Type.GetTypeCode(type)
            Case TypeCode.Boolean : Write(New Byte() {&H68, 1})
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16 : Write(New Byte() {&H26, 2})
            Case TypeCode.UInt16, TypeCode.Int32 : Write(New Byte() {&H26, 4})
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Write(New Byte() {&H26, 8})
            Case TypeCode.Single, TypeCode.Double : Write(New Byte() {&H6D, 8})
            Case TypeCode.Decimal : Write(New Byte() {&H6A, 17, 38, CByte(scale)})
            Case TypeCode.DateTime : Write(New Byte() {&H6F, 8})
            Case Else
                If type Is GetType(Byte()) Then
                    Write(New Byte() {&HA5, &HFF, &HFF})
                Else
                    Write(New Byte() {&HE7, &HFF, &HFF})
                    Write(Collation)
                End If
        End Select
    End Sub

    Public Sub Value(ByVal type As Type, ByVal scale As Integer, ByVal v As Object)
        Dim code As TypeCode = Type.GetTypeCode(type)
        Dim plp As Boolean = code = TypeCode.String OrElse code = TypeCode.Object OrElse code = TypeCode.Char
        If v Is Nothing OrElse IsDBNull(v) Then
            If plp Then Write(ULong.MaxValue) Else Write(CByte(0))
            Return
        End If
        Select Case code
            Case TypeCode.Boolean : Write(CByte(1)) : Write(CByte(If(CBool(v), 1, 0)))
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16 : Write(CByte(2)) : Write(Convert.ToInt16(v))
            Case TypeCode.UInt16, TypeCode.Int32 : Write(CByte(4)) : Write(Convert.ToInt32(v))
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Write(CByte(8)) : Write(Convert.ToInt64(v))
            Case TypeCode.Single, TypeCode.Double : Write(CByte(8)) : Write(Convert.ToDouble(v))
            Case TypeCode.Decimal
                Dim d As Decimal = Math.Round(CDec(v), scale)
                Dim digits As Byte() = BigInteger.Parse(Math.Abs(d).ToString("F" & scale, CultureInfo.InvariantCulture).Replace(".", "")).ToByteArray()
                ReDim Preserve digits(15)
                Write(CByte(17))
                Write(CByte(If(d < 0, 0, 1)))
                Write(digits)
            Case TypeCode.DateTime
                Dim t As Date = CDate(v)
                Write(CByte(8))
                Write((t.Date - BaseDate).Days)
                Write(CUInt(Math.Round(t.TimeOfDay.Ticks / TimeSpan.TicksPerMillisecond * 0.3)))
            Case Else
                Dim bytes As Byte() = If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                Write(CULng(bytes.Length))
                If bytes.Length > 0 Then
                    Write(bytes.Length)
                    Write(bytes)
                End If
                Write(0)
        End Select
    End Sub
End Class

''' <summary>
''' Reads a request's payload: plain numbers, names and the typed values of RPC parameters.
''' </summary>
Public Class TdsReader
    Inherits BinaryReader

    Public Sub New(ByVal payload As Byte())
        MyBase.New(New MemoryStream(payload), Encoding.Unicode)
    End Sub

    Public ReadOnly Property AtEnd() As Boolean
        Get
            Return BaseStream.Position >= BaseStream.Length
        End Get
    End Property

    Public Function UnicodeText(ByVal chars As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(chars * 2))
    End Function

    ''' <summary>
    ''' Reads a TYPE_INFO and its value; gives the value (DBNull for NULL) and its .NET type.
    ''' </summary>
    Public Function TypedValue(ByRef type As Type) As Object
        Dim token As Byte = ReadByte()
        Select Case token
            Case &H26, &H68, &H6D, &H6E, &H6F ' intn, bitn, floatn, moneyn, datetimen
                Dim size As Byte = ReadByte()
                type = FixedType(token, size)
                Dim length As Byte = ReadByte()
                If length = 0 Then Return DBNull.Value
                Select Case token
                    Case &H68 : Return ReadByte() <> 0
                    Case &H6D : Return If(length = 4, CDbl(ReadSingle()), ReadDouble())
                    Case &H6E : Return If(length = 4, ReadInt32(), (CLng(ReadInt32()) << 32) Or ReadUInt32()) / 10000D
                    Case &H6F
                        If length = 4 Then Return TdsWriter.BaseDate.AddDays(ReadUInt16()).AddMinutes(ReadUInt16())
                        Return TdsWriter.BaseDate.AddDays(ReadInt32()).AddMilliseconds(Math.Round(ReadUInt32() / 0.3))
                    Case Else
                        Select Case length
                            Case 1 : Return CShort(ReadByte())
                            Case 2 : Return ReadInt16()
                            Case 4 : Return ReadInt32()
                            Case Else : Return ReadInt64()
                        End Select
                End Select
            Case &H6A, &H6C ' decimal, numeric
                ReadBytes(2)
                Dim scale As Byte = ReadByte()
                type = GetType(Decimal)
                Dim length As Byte = ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim negative As Boolean = ReadByte() = 0
                Dim digits As Byte() = ReadBytes(length - 1)
                ReDim Preserve digits(11)
                Return New Decimal(BitConverter.ToInt32(digits, 0), BitConverter.ToInt32(digits, 4), BitConverter.ToInt32(digits, 8), negative, scale)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD, &H23, &H63, &H22 ' (var)char, n(var)char, (var)binary, text, ntext, image
                Dim longType As Boolean = token = &H23 OrElse token = &H63 OrElse token = &H22
                Dim maxLength As Long = If(longType, ReadInt32(), ReadUInt16())
                Dim binary As Boolean = token = &HA5 OrElse token = &HAD OrElse token = &H22
                If Not binary Then ReadBytes(5) ' the collation: SqlClient sends the one the stand-in announced
                type = If(binary, GetType(Byte()), GetType(String))
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    bytes = ReadPlp()
                Else
                    Dim length As Long = If(longType, ReadInt32(), ReadUInt16())
                    bytes = If(length = -1 OrElse length = &HFFFF, Nothing, ReadBytes(CInt(length)))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                If binary Then Return bytes
                If token = &HE7 OrElse token = &HEF OrElse token = &H63 Then Return Encoding.Unicode.GetString(bytes)
                Return Encoding.GetEncoding(1252).GetString(bytes)
            Case Else
                ' Parameters of other types, such as uniqueidentifier, date, time, datetime2 or
                ' datetimeoffset, are refused here, while SQL Server accepts them.
                Throw New NotSupportedException("TDS type 0x" & token.ToString("X2") & " is not supported by the SQL Server stand-in")
        End Select
    End Function

    Private Function ReadPlp() As Byte()
        Dim total As ULong = ReadUInt64()
        If total = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = ReadInt32()
            If chunk = 0 Then Exit Do
            data.Write(ReadBytes(chunk), 0, chunk)
        Loop
        Return data.ToArray()
    End Function

    Private Shared Function FixedType(ByVal token As Byte, ByVal size As Byte) As Type
        Select Case token
            Case &H68 : Return GetType(Boolean)
            Case &H6D : Return GetType(Double)
            Case &H6E : Return GetType(Decimal)
            Case &H6F : Return GetType(Date)
            Case Else : Return If(size = 8, GetType(Long), If(size = 4, GetType(Integer), GetType(Short)))
        End Select
    End Function
End Class
