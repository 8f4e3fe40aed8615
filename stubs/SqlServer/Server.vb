' Stand-in for SQL Server, which this machine cannot have. It serves the two instances that the
' program names, answers SQL Server browser requests on UDP 1434, speaks the part of TDS that the
' program's SqlClient uses, and keeps each database as a SQLite file NAME.mdf in the instance's folder.
' Start: mono SqlServer.exe DATA_FOLDER (from the folder the program runs in: both take C:\Backup there).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Server

    Public DataFolder As String
    Public ReadOnly Instances As New Dictionary(Of String, Instance)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Sessions As New List(Of Session)
    Public ReadOnly BatchLock As New Object
    Private lastSpid As Integer = 50

    Sub Main(ByVal args As String())
        DataFolder = Path.GetFullPath(args(0))
        For Each name In {"SCHOOLPRO", "SQLEXPRESS"}
            Instances.Add(name, New Instance(name))
            Console.WriteLine(Environment.MachineName & "\" & name & ": TCP port " & Instances(name).Port)
        Next

        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Any, 1434))
        Do
            Dim peer As IPEndPoint = Nothing
            Dim request As Byte() = udp.Receive(peer)
            Dim inst As Instance = Nothing
            If request.Length > 1 AndAlso request(0) = 4 AndAlso
               Instances.TryGetValue(Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0)), inst) Then
                Dim text As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" & inst.Name &
                                                            ";IsClustered;No;Version;15.0.2000.5;tcp;" & inst.Port & ";;")
                Dim reply As Byte() = New Byte() {5, CByte(text.Length And 255), CByte(text.Length >> 8)}.Concat(text).ToArray()
                udp.Send(reply, reply.Length, peer)
            End If
        Loop
    End Sub

    Public Function NewSpid() As Integer
        Return Interlocked.Increment(lastSpid)
    End Function

End Module

''' <summary>An instance: its folder of databases and its TCP port.</summary>
Public Class Instance

    Public ReadOnly Name As String
    Public ReadOnly Folder As String
    Public ReadOnly Port As Integer
    Private ReadOnly dbids As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {{"master", 1}}

    Public Sub New(ByVal name As String)
        Me.Name = name
        Folder = Path.Combine(DataFolder, name)
        Directory.CreateDirectory(Folder)
        Dim listener As New TcpListener(IPAddress.Any, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim accept As New Thread(Sub()
                                     Do
                                         Dim s As New Session(Me, listener.AcceptTcpClient())
                                     Loop
                                 End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    Public Function DataFile(ByVal db As String) As String
        Return Path.Combine(Folder, db & ".mdf")
    End Function

    ''' <summary>The database's files as logical name and path, the data file first.</summary>
    Public Function Files(ByVal db As String) As KeyValuePair(Of String, String)()
        Return {New KeyValuePair(Of String, String)(db, DataFile(db)),
                New KeyValuePair(Of String, String)(db & "_log", Path.Combine(Folder, db & "_log.ldf"))}
    End Function

    ''' <summary>The databases, master and one a data file, with their ids.</summary>
    Public Function Databases() As Dictionary(Of String, Integer)
        SyncLock dbids
            For Each f In Directory.GetFiles(Folder, "*.mdf").OrderBy(Function(x) x, StringComparer.Ordinal)
                Dim db As String = Path.GetFileNameWithoutExtension(f)
                If Not dbids.ContainsKey(db) Then dbids.Add(db, dbids.Count + 4)
            Next
            Return dbids.Where(Function(kv) kv.Value = 1 OrElse File.Exists(DataFile(kv.Key))).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value, StringComparer.OrdinalIgnoreCase)
        End SyncLock
    End Function

    ''' <summary>The database's name as the instance holds it; error 911 when there is none.</summary>
    Public Function FindDatabase(ByVal db As String) As String
        Dim found As String = Databases().Keys.FirstOrDefault(Function(k) String.Equals(k, db, StringComparison.OrdinalIgnoreCase))
        If found Is Nothing Then Throw New ServerError(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
        Return found
    End Function

End Class

''' <summary>An error that goes back to the client with its number.</summary>
Public Class ServerError
    Inherits Exception

    Public ReadOnly Number As Integer

    Public Sub New(ByVal number As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub

End Class
