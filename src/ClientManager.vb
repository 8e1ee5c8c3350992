Imports System.IO
Imports System.Net.Sockets
Imports System.Threading


''' <summary>
''' Each instance serves one connection: Start reads strings in a loop and hands each one to a new
''' background thread running SendString, which registers this connection or forwards the text.
''' </summary>
Public Class ClientManager

    Private _Client As TcpClient
    Private _ID As String
    Private bWriter As BinaryWriter
    Private bReader As BinaryReader
    Private _ClientList As Hashtable
    ''' <summary>
    ''' Synchronized because Start enqueues while several SendString threads dequeue at once; each
    ''' thread takes one item, not necessarily the one queued just before it started.
    ''' </summary>
    Private _Queue As Queue = Queue.Synchronized(New Queue)
    Public MyThread As Threading.Thread

    ''' <summary>
    ''' The hashtable maps ID strings to TcpClient objects; the integer ID is kept in string form
    ''' until an INFO message replaces it.
    ''' </summary>
    Public Sub New(ByVal client As TcpClient, ByVal ID As Integer, ByRef ClientList As Hashtable)
        Try
            _Client = client
            _ID = ID
            _ClientList = ClientList
            _Client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
        Catch ex As Exception
            EventLogWriter("Exception in New() Client: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub Start()
        Dim instr As String = ""
        Try
            While _Client.Connected
                Dim aStream As NetworkStream = _Client.GetStream()
                Dim bReader As New BinaryReader(aStream)
                ' ReadString blocks until a whole length-prefixed string arrives; a closed stream
                ' throws, which ends the loop through Finally.
                instr = bReader.ReadString

                If Not instr = "" Then
                    _Queue.Enqueue(instr)
                    Dim t As New Threading.Thread(AddressOf SendString)
                    t.IsBackground = True
                    t.Start()
                End If
            End While
        Catch ex As Exception
            EventLogWriter("Exception in Client Start(): " & ex.Message, EventLogEntryType.Error)
        Finally
            Try
                _Client.Close()
                ' Removes the entry only while it still points at this connection, so a newer
                ' client registered under the same ID keeps its entry.
                If _ClientList(_ID) Is _Client Then _ClientList.Remove(_ID)
                MyThread.Abort()
            Catch ex As Exception

            End Try
        End Try
    End Sub

    Public Sub SendString()
        Dim s() As String
        Dim bWriter As BinaryWriter
        Try
            Dim instr As String = _Queue.Dequeue
            Dim destClient As TcpClient
            ' "INFO;42" registers this connection as "42", while "MSG;42;hi" forwards the full
            ' text "MSG;42;hi" to the client stored under "42".
            s = instr.Split(";"c)
            If s(0) = "INFO" Then
                _ID = s(1)
                _ClientList(_ID) = _Client
            ElseIf Not s(1) = "" Then
                destClient = _ClientList(s(1))
                If Not destClient Is Nothing Then
                    ' Locking the destination keeps frames written by different relay threads from
                    ' interleaving on its stream.
                    SyncLock destClient
                        bWriter = New BinaryWriter(destClient.GetStream())

                        bWriter.Write(instr)
                    End SyncLock
                Else
                    SyncLock _Client
                        bWriter = New BinaryWriter(_Client.GetStream)
                        bWriter.Write("NOTCONNECTED")
                    End SyncLock

                End If
            End If
        Catch ex As Exception
            If s.Length < 2 Or s Is Nothing Then
                EventLogWriter("Exception in client connect.", EventLogEntryType.Error)
            Else
                EventLogWriter("Exception in Client SendString, ID(" & s(1) & ": " & ex.Message, EventLogEntryType.Error)
            End If

        End Try
    End Sub

End Class
