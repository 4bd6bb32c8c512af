' Stand-in for SQL Server, to run and test the program here: a TDS 7.4 server on a loopback port that
' SqlClient logs into, with no encryption. It serves one database whose name, user and password it is
' started with, and answers the program's two statements by the routine's name, with the parameter
' values of SqlClient's sp_executesql call: SP_GET_FACTURAS_UN (a CAMPO column, a row for each stored
' document) and UPDATEFEL (stores its values). Its tables are in one file (Store).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TdsServer
    Private ReadOnly listener As TcpListener
    Private ReadOnly store As Store
    Private ReadOnly database, user, password As String
    ' SQL_Latin1_General_CP1_CI_AS: the server's collation and that of the CAMPO column.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Private Const Unanswered = "The stand-in answers only SP_GET_FACTURAS_UN and UPDATEFEL."

    Public Sub New(port As Integer, store As Store, database As String, user As String, password As String)
        listener = New TcpListener(IPAddress.Loopback, port)
        Me.store = store
        Me.database = database
        Me.user = user
        Me.password = password
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Call New Thread(Sub()
                            Do
                                Dim client = listener.AcceptTcpClient()
                                Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    Select Case type
                        Case &H12 : Send(stream, Prelogin())
                        Case &H10
                            Dim refusal = Login(message)
                            If refusal IsNot Nothing Then Send(stream, Fault(refusal.Value.Number, refusal.Value.Text, &HFD)) : Exit Do
                            Send(stream, LoginAck())
                        Case &H3 : Send(stream, Rpc(message))
                        Case Else : Send(stream, Fault(2812, Unanswered, &HFD))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' A message is one or more packets: an 8-byte header (type, status with bit 0 on the last packet,
    ' length in big-endian order) and the data.
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim data As New MemoryStream
        Dim header(7) As Byte
        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            stream.ReadExactly(body)
            data.Write(body)
        Loop Until (header(1) And 1) = 1
        Return data.ToArray()
    End Function

    Private Shared Sub Send(stream As Stream, data As Byte())
        Dim at = 0, id As Byte = 1
        Do
            Dim size = Math.Min(4088, data.Length - at)
            Dim length = size + 8
            stream.Write({&H4, If(at + size = data.Length, 1, 0), CByte(length \ 256), CByte(length Mod 256), 0, 0, id, 0})
            stream.Write(data, at, size)
            at += size : id = CByte((id + 1) Mod 256)
        Loop While at < data.Length
    End Sub

    ' Options VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT and MARS.
    Private Shared Function Prelogin() As Byte()
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    ' LOGIN7: offset and length (in characters) of the user at 40, password at 44, database at 68.
    Private Function Login(m As Byte()) As (Number As Integer, Text As String)?
        Dim field = Function(at As Integer) New ArraySegment(Of Byte)(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2).ToArray()
        Dim name = Encoding.Unicode.GetString(field(40))
        ' The password's bytes have their halves swapped and are XORed with A5.
        Dim secret = field(44).Select(Function(b) CByte(((b Xor &HA5) >> 4) Or (((b Xor &HA5) << 4) And &HFF))).ToArray()
        Dim requested = Encoding.Unicode.GetString(field(68))
        If name <> user OrElse Encoding.Unicode.GetString(secret) <> password Then Return (18456, $"Login failed for user '{name}'.")
        If requested <> "" AndAlso Not requested.Equals(database, StringComparison.OrdinalIgnoreCase) Then Return (4060, $"Cannot open database ""{requested}"" requested by the login. The login failed.")
        Return Nothing
    End Function

    Private Function LoginAck() As Byte()
        Dim w As New Tokens
        w.EnvChange(1, w.BVarChar(database), {0})
        w.EnvChange(7, New Byte() {5}.Concat(Collation).ToArray(), {0})
        Dim name = w.BVarChar("Stand-in")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4}) : w.Write(name) : w.Write(New Byte() {16, 0, 0, 0})
        w.Done(&HFD, 0, 0)
        Return w.ToArray()
    End Function

    ' RPC: ALL_HEADERS, the procedure (sp_executesql by number or by name), its flags, then the
    ' parameters: the statement, the declarations, and the values.
    Private Function Rpc(m As Byte()) As Byte()
        Try
            Dim r As New BinaryReader(New MemoryStream(m))
            r.BaseStream.Position = r.ReadUInt32()
            Dim nameLength = r.ReadUInt16()
            r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2))
            r.ReadUInt16()
            Dim statement As String = Nothing
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            While r.BaseStream.Position < m.Length
                Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim value = ReadValue(r)
                If statement Is Nothing Then statement = CStr(value) Else values(name) = value
            End While
            Dim w As New Tokens
            If statement.Contains("SP_GET_FACTURAS_UN", StringComparison.OrdinalIgnoreCase) Then
                Dim rows = store.Documents(CStr(values("@serie")), CStr(values("@numero")))
                w.Write(New Byte() {&H81, 1, 0, 0, 0, 0, 0, 1, 0, &HE7, &HFF, &HFF}) : w.Write(Collation)
                w.Write(w.BVarChar("CAMPO"))
                For Each campo In rows
                    Dim text = Encoding.Unicode.GetBytes(campo)
                    w.Write(CByte(&HD1)) : w.Write(CULng(text.Length))
                    If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                    w.Write(0)
                Next
                w.Done(&HFF, &H10, rows.Count)
            ElseIf statement.Contains("UPDATEFEL", StringComparison.OrdinalIgnoreCase) Then
                store.UpdateFel(values)
                w.Done(&HFF, &H10, 1)
            Else
                Return Fault(2812, Unanswered, &HFE)
            End If
            w.Write(CByte(&H79)) : w.Write(0)
            w.Done(&HFE, 0, 0)
            Return w.ToArray()
        Catch ex As Exception When TypeOf ex IsNot IOException
            Return Fault(50000, ex.Message, &HFE)
        End Try
    End Function

    ' NVARCHAR, short or PLP (in chunks), and INTN: what SqlClient sends for String and Integer values.
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        If type = &H26 Then
            r.ReadByte()
            Dim length = r.ReadByte()
            Return If(length = 0, Nothing, CObj(BitConverter.ToInt32(r.ReadBytes(length), 0)))
        End If
        If type <> &HE7 Then Throw New NotSupportedException($"The stand-in takes no parameter of TDS type {type:X2}.")
        Dim maxLength = r.ReadUInt16()
        r.ReadBytes(5)
        If maxLength <> &HFFFF Then
            Dim length = r.ReadUInt16()
            Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
        End If
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim text As New MemoryStream
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
            text.Write(r.ReadBytes(chunk))
        Loop
    End Function

    ' An ERROR token (class 14 or 16, so SqlClient throws SqlException), then DONE with its error bit.
    Private Shared Function Fault(number As Integer, text As String, done As Byte) As Byte()
        Dim w As New Tokens
        Dim server = w.BVarChar("stand-in"), message = Encoding.Unicode.GetBytes(text)
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + message.Length + server.Length + 1 + 4))
        w.Write(number) : w.Write(CByte(1)) : w.Write(CByte(If(number = 18456, 14, 16)))
        w.Write(CUShort(text.Length)) : w.Write(message) : w.Write(server) : w.Write(CByte(0)) : w.Write(1)
        w.Done(done, 2, 0)
        Return w.ToArray()
    End Function

    Private Class Tokens
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream)
        End Sub

        Public Function BVarChar(text As String) As Byte()
            Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
        End Function

        Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
            Write(CByte(&HE3)) : Write(CUShort(1 + newValue.Length + oldValue.Length)) : Write(type) : Write(newValue) : Write(oldValue)
        End Sub

        ' DONE (FD), DONEPROC (FE) or DONEINPROC (FF): status, current command and row count.
        Public Sub Done(token As Byte, status As UShort, count As Long)
            Write(token) : Write(status) : Write(CUShort(0)) : Write(count)
        End Sub

        Public Function ToArray() As Byte()
            Return CType(BaseStream, MemoryStream).ToArray()
        End Function
    End Class
End Class
