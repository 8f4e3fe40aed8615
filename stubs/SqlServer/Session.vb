' Stand-in for SQL Server: one client connection, speaking TDS (prelogin, login, SQL batch and
' sp_executesql RPC requests; replies as tokens).
Imports System.Net.Sockets
Imports System.Threading

Public Class Session

    Public ReadOnly Spid As Integer = NewSpid()
    Public ReadOnly Inst As Instance
    Public Database As String = "master"
    Private loginDatabase As String = "master"
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream

    Public Sub New(ByVal inst As Instance, ByVal client As TcpClient)
        Me.Inst = inst
        Me.client = client
        stream = client.GetStream()
        Dim t As New Thread(AddressOf Run)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>Ends the session, as KILL does.</summary>
    Public Sub Kill()
        SyncLock Sessions
            Sessions.Remove(Me)
        End SyncLock
        client.Close()
    End Sub

    Private Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg As Byte() = ReadMessage(type, status)
                ' A connection taken again from the client's pool asks for a reset.
                If (status And 8) <> 0 Then Database = loginDatabase
                ' Other packet types, attention (cancel) requests among them, are ignored with no
                ' reply, whereas SQL Server answers an attention with a DONE token.
                Select Case type
                    Case &H12
                        Send(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                         15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10
                        Login(msg)
                    Case &H1
                        Dim headers As Integer = BitConverter.ToInt32(msg, 0)
                        Execute(Encoding.Unicode.GetString(msg, headers, msg.Length - headers), New Dictionary(Of String, String))
                    Case &H3
                        Rpc(msg)
                End Select
            Loop
        Catch ex As Exception
            ' The client went away or the session was killed.
        Finally
            Kill()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim header As Byte() = ReadBytes(8)
            type = header(0)
            status = header(1)
            body.Write(ReadBytes(header(2) * 256 + header(3) - 8), 0, header(2) * 256 + header(3) - 8)
        Loop While (status And 1) = 0
        Return body.ToArray()
    End Function

    Private Function ReadBytes(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a reply as packets; the last one ends the message unless more is to come.</summary>
    Public Sub Send(ByVal payload As Byte(), Optional ByVal last As Boolean = True)
        Dim pos As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, payload.Length - pos)
            Dim ending As Boolean = last AndAlso pos + n = payload.Length
            stream.Write(New Byte() {4, If(ending, CByte(1), CByte(0)), CByte((n + 8) >> 8), CByte((n + 8) And 255),
                                     CByte(Spid >> 8), CByte(Spid And 255), 1, 0}, 0, 8)
            stream.Write(payload, pos, n)
            pos += n
        Loop While pos < payload.Length
    End Sub

    ''' <summary>
    ''' Credentials are never checked, so any user name and password log in, whereas SQL Server
    ''' refuses a wrong sa password with error 18456.
    ''' </summary>
    Private Sub Login(ByVal msg As Byte())
        Dim w As New TokenWriter
        Dim db As String = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Try
            If db <> "" Then loginDatabase = Inst.FindDatabase(db)
        Catch ex As ServerError
            w.Message(&HAA, 4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
            w.Done(2, 0)
            Send(w.Take())
            Throw
        End Try
        Database = loginDatabase
        w.Token(&HE3, New Byte() {7, 5, &H11, 4, &HD0, 0, 0, 0})
        w.EnvChange(1, Database, "master")
        Dim ack As New TokenWriter
        ack.Write(New Byte() {1, &H74, 0, 0, 4})
        ack.BVarChar("Microsoft SQL Server")
        ack.Write(New Byte() {15, 0, 7, &HD0})
        w.Token(&HAD, ack.Take())
        ' The packet size is always reported as 4096, whatever the login asked for, whereas SQL
        ' Server grants the requested size within its limits.
        w.EnvChange(4, "4096", "4096")
        w.Done(0, 0)
        SyncLock Sessions
            Sessions.Add(Me)
        End SyncLock
        Send(w.Take())
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the NVARCHAR parameters.</summary>
    Private Sub Rpc(ByVal msg As Byte())
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.BaseStream.Position = BitConverter.ToInt32(msg, 0) + 6
        Dim names As New List(Of String), values As New List(Of String)
        While r.BaseStream.Position < msg.Length
            names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
            r.ReadByte()
            If r.ReadByte() <> &HE7 Then Throw New NotSupportedException("only NVARCHAR parameters")
            r.ReadBytes(7)
            Dim length As Integer = r.ReadUInt16()
            values.Add(If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length))))
        End While
        Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 2 To names.Count - 1
            parameters.Add(names(i), values(i))
        Next
        Execute(values(0), parameters)
    End Sub

    Private Sub Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, String))
        Dim w As New TokenWriter
        Try
            ' Every batch on every instance runs one at a time under this lock, whereas SQL Server
            ' runs the batches of different sessions concurrently.
            SyncLock BatchLock
                Dim use As Match = Regex.Match(sql, "^\s*USE\s+\[((?:[^\]]|\]\])*)\]\s*;?", RegexOptions.IgnoreCase)
                If use.Success Then
                    Dim db As String = Inst.FindDatabase(use.Groups(1).Value.Replace("]]", "]"))
                    w.EnvChange(1, db, Database)
                    Database = db
                    sql = sql.Substring(use.Length)
                End If
                Statements.Run(Me, sql, parameters, w)
            End SyncLock
            w.Done(0, 0)
        Catch ex As Exception
            w.Message(&HAA, If(TypeOf ex Is ServerError, CType(ex, ServerError).Number, 50000), 16, ex.Message)
            w.Done(2, 0)
        End Try
        Send(w.Take())
    End Sub

End Class

''' <summary>Writes TDS tokens; numbers little-endian.</summary>
Public Class TokenWriter
    Inherits BinaryWriter

    Public Sub New()
        MyBase.New(New MemoryStream)
    End Sub

    ''' <summary>What was written so far, which is then cleared.</summary>
    Public Function Take() As Byte()
        Dim ms As MemoryStream = CType(BaseStream, MemoryStream)
        Dim bytes As Byte() = ms.ToArray()
        ms.SetLength(0)
        Return bytes
    End Function

    Public Sub BVarChar(ByVal s As String)
        Write(CByte(s.Length))
        Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Token(ByVal type As Byte, ByVal body As Byte())
        Write(type)
        Write(CUShort(body.Length))
        Write(body)
    End Sub

    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Dim b As New TokenWriter
        b.Write(type)
        b.BVarChar(newValue)
        b.BVarChar(oldValue)
        Token(&HE3, b.Take())
    End Sub

    ''' <summary>An INFO (&amp;HAB) or ERROR (&amp;HAA) token.</summary>
    Public Sub Message(ByVal type As Byte, ByVal number As Integer, ByVal level As Byte, ByVal text As String)
        Dim b As New TokenWriter
        b.Write(number)
        b.Write(CByte(1))
        b.Write(level)
        b.Write(CUShort(text.Length))
        b.Write(Encoding.Unicode.GetBytes(text))
        b.BVarChar(Environment.MachineName)
        b.BVarChar("")
        b.Write(1)
        Token(type, b.Take())
    End Sub

    ''' <summary>DONE: status 1 more, 2 error, &amp;H10 count; command &amp;HC1 after a SELECT's rows.</summary>
    Public Sub Done(ByVal status As UShort, ByVal count As Long, Optional ByVal command As UShort = 0)
        Write(CByte(&HFD))
        Write(status)
        Write(command)
        Write(count)
    End Sub

    ''' <summary>A result: COLMETADATA, ROWs and a DONE with the count. Integer columns are INTN(8),
    ''' the rest NVARCHAR.</summary>
    Public Sub Result(ByVal names As IList(Of String), ByVal isInteger As IList(Of Boolean), ByVal rows As List(Of Object()))
        Write(CByte(&H81))
        Write(CUShort(names.Count))
        For i As Integer = 0 To names.Count - 1
            Write(0)
            Write(CUShort(1))
            If isInteger(i) Then
                Write(New Byte() {&H26, 8})
            Else
                Write(New Byte() {&HE7, &H40, &H1F, &H11, 4, &HD0, 0, 0})
            End If
            BVarChar(names(i))
        Next
        For Each row In rows
            Write(CByte(&HD1))
            For i As Integer = 0 To names.Count - 1
                If IsDBNull(row(i)) OrElse row(i) Is Nothing Then
                    Write(If(isInteger(i), New Byte() {0}, New Byte() {&HFF, &HFF}))
                ElseIf isInteger(i) Then
                    Write(CByte(8))
                    Write(Convert.ToInt64(row(i)))
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(row(i)))
                    Write(CUShort(text.Length))
                    Write(text)
                End If
            Next
        Next
        Done(&H11, rows.Count, &HC1)
    End Sub

End Class
