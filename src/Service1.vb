Imports System.Net.Sockets
Imports System.Threading

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public _Clients As Hashtable
    Public _Listener As New TcpListener(80)
    Public _Listener2 As New TcpListener(8080)

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            _Clients = Hashtable.Synchronized(New Hashtable)
            _Listener.Start()
            Dim startThread As New Threading.Thread(AddressOf DoForever)
            startThread.IsBackground = True
            startThread.Start()

            _Listener2.Start()
            Dim startThread2 As New Threading.Thread(AddressOf DoForever2)
            startThread2.IsBackground = True
            startThread2.Start()
        Catch ex As Exception
            EventLogWriter("Exception in Service Start: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Sub DoForever()
        While 1 = 1
            Try
                Dim _Client As TcpClient = _Listener.AcceptTcpClient()
                Dim _ClientThread As New ClientManager(_Client, 0, _Clients)
                Dim t As New Threading.Thread(AddressOf _ClientThread.Start)
                t.IsBackground = True
                _ClientThread.MyThread = t
                t.Start()
            Catch ex As Exception
                EventLogWriter("Exception in Service Loop: " & ex.Message, EventLogEntryType.Error)
            End Try
        End While
    End Sub
    Sub DoForever2()
        While 1 = 1
            Try
                Dim _Client As TcpClient = _Listener2.AcceptTcpClient()
                Dim _ClientThread As New ClientManager(_Client, 0, _Clients)
                Dim t As New Threading.Thread(AddressOf _ClientThread.Start)
                t.IsBackground = True
                _ClientThread.MyThread = t
                t.Start()
            Catch ex As Exception
                EventLogWriter("Exception in Service Loop: " & ex.Message, EventLogEntryType.Error)
            End Try
        End While
    End Sub


    Protected Overrides Sub OnStop()
    End Sub

End Class
