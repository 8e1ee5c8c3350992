Imports System.IO
Imports System.Net.Sockets
Imports Xunit

' Starts the real Service1 once for the whole run: its ports are fixed.
Public Class RouterFixture
    Inherits Service1

    ''' <summary>
    ''' A random folder under the temp path keeps each run's event log files apart from earlier
    ''' runs; LogsMalformedMessageAndKeepsRouting reads entries back from its Application subfolder.
    ''' </summary>
    Public ReadOnly LogFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' Mono reads MONO_EVENTLOG_TYPE to write event log entries as local files, so this must be
        ' set before OnStart runs.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & LogFolder)
        OnStart(Nothing)
    End Sub
End Class

''' <summary>
''' xUnit builds one RouterFixture for every test in the Router collection and runs those tests one
''' after another, so the fixed ports are bound only once.
''' </summary>
<CollectionDefinition("Router")>
Public Class RouterCollection
    Implements ICollectionFixture(Of RouterFixture)
End Class

<Collection("Router")>
Public Class RouterTests
    Private ReadOnly _Service As RouterFixture

    Public Sub New(ByVal service As RouterFixture)
        _Service = service
    End Sub

    ''' <summary>
    ''' Polls every 50 ms for up to 10 seconds, then asserts the condition one last time so a
    ''' timeout fails the test.
    ''' </summary>
    Private Shared Sub WaitUntil(ByVal condition As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        While Not condition() AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(50)
        End While
        Assert.True(condition())
    End Sub

    Private Function Register(ByVal port As Integer, ByVal id As String) As TcpClient
        Dim client As New TcpClient("127.0.0.1", port)
        client.ReceiveTimeout = 10000
        Send(client, "INFO;" & id)
        ' Matches this socket's local endpoint to the remote endpoint of the service's entry for
        ' the id, so a later send cannot race the registration and a re-registered id waits for
        ' its newest connection.
        WaitUntil(Function() client.Client.LocalEndPoint.Equals(_Service._Clients(id)?.Client.RemoteEndPoint))
        Return client
    End Function

    Private Shared Sub Send(ByVal client As TcpClient, ByVal message As String)
        ' BinaryWriter.Write(String) sends a 7-bit encoded length prefix and then UTF-8 bytes,
        ' which is the framing BinaryReader.ReadString in Receive expects.
        Call New BinaryWriter(client.GetStream()).Write(message)
    End Sub

    Private Shared Function Receive(ByVal client As TcpClient) As String
        Return New BinaryReader(client.GetStream()).ReadString()
    End Function

    <Fact>
    Public Sub RoutesMessagesBetweenBothPorts()
        Using alice As TcpClient = Register(80, "alice"), bob As TcpClient = Register(8080, "bob")
            Send(alice, "CALL;bob;hello")
            Assert.Equal("CALL;bob;hello", Receive(bob))
            Send(bob, "RING;alice;hi;there")
            Assert.Equal("RING;alice;hi;there", Receive(alice))
        End Using
    End Sub

    <Fact>
    Public Sub AnswersNotConnectedForUnknownAndDisconnectedIds()
        Using carol As TcpClient = Register(80, "carol")
            Send(carol, "CALL;nobody;x")
            Assert.Equal("NOTCONNECTED", Receive(carol))

            ' Registers and then closes at once, and the wait ensures the service has dropped the
            ' id, so the call below tests a disconnected id rather than a live one.
            Register(8080, "dave").Close()
            WaitUntil(Function() Not _Service._Clients.ContainsKey("dave"))
            Send(carol, "CALL;dave;x")
            Assert.Equal("NOTCONNECTED", Receive(carol))
        End Using
    End Sub

    <Fact>
    Public Sub LogsMalformedMessageAndKeepsRouting()
        Using erin As TcpClient = Register(8080, "erin")
            Send(erin, "junk")
            Dim entries As String = ""
            WaitUntil(Function()
                          ' Resets on every poll so the text holds only the latest read of all log
                          ' files.
                          entries = ""
                          Dim folder As String = Path.Combine(_Service.LogFolder, "Application")
                          If Not Directory.Exists(folder) Then Return False
                          For Each file As String In Directory.GetFiles(folder)
                              entries &= IO.File.ReadAllText(file)
                          Next
                          Return entries.Contains("Exception in client connect.")
                      End Function)
            Assert.Contains("Source: PhoneServiceRouter", entries)
            ' The malformed message must be logged from the connection handler, not from client
            ' construction.
            Assert.DoesNotContain("Exception in New() Client", entries)

            ' Calling its own id checks that the connection still routes after the bad message.
            Send(erin, "CALL;erin;again")
            Assert.Equal("CALL;erin;again", Receive(erin))
        End Using
    End Sub

    <Fact>
    Public Sub ConcurrentMessagesArriveWholeAtTheirOwnClients()
        ' Each message is about 20,010 bytes, which needs a 3-byte length prefix. Interleaving 50
        ' such pairs checks that frames to mike and nina arrive whole and are never mixed.
        Dim body As New String("z"c, 20000)
        Using lena As TcpClient = Register(80, "lena"), mike As TcpClient = Register(8080, "mike"), nina As TcpClient = Register(8080, "nina")
            For i As Integer = 1 To 50
                Send(lena, "CALL;mike;" & body)
                Send(lena, "CALL;nina;" & body)
            Next
            For i As Integer = 1 To 50
                Assert.Equal("CALL;mike;" & body, Receive(mike))
                Assert.Equal("CALL;nina;" & body, Receive(nina))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ReconnectedIdReceivesOnItsNewConnection()
        Using kate As TcpClient = Register(80, "kate"), oldPhone As TcpClient = Register(80, "phone"), newPhone As TcpClient = Register(8080, "phone")
            ' The older connection for "phone" closes after the newer one has registered. The
            ' half-second pause lets the service handle that close before the call, and the test
            ' asserts that the call still reaches the new connection.
            oldPhone.Close()
            Threading.Thread.Sleep(500)
            Send(kate, "CALL;phone;x")
            Assert.Equal("CALL;phone;x", Receive(newPhone))
        End Using
    End Sub
End Class
