Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Server Winsock Object
''' </summary>
<ComVisible(True)> _
Public Class ServerWinsockObject

#Region " Cross Thread Communication "
    ''' <summary>
    ''' OnMessage is an event that is raised when
    ''' a client has written a buffer to a socket connection
    ''' on the listening port of the machine where this code runs.
    ''' </summary>
    ''' <param name="IncomingMessage">Data buffer received</param>
    Public Event OnMessage(ByVal IncomingMessage As String)

#End Region
#Region " Private Variables "
    ''' <summary>
    ''' Maximum allowed concurrent connections
    ''' </summary>
    Private Const MaxThread As Integer = 500
    ''' <summary>
    ''' TCP connection listener
    ''' </summary>
    Private oListener As TcpListener

    ''' <summary>
    ''' Stop listening for connections flag
    ''' </summary>
    Private bStopListener As Boolean

    ''' <summary>
    ''' The number of threads currently active
    ''' </summary>
    Private ActiveThreads As Integer

    Private _portno As Integer
    Private _ParentObject As Object
#End Region
#Region " New Property - Parent Object "
    Public Property ParentObject() As Object
        Get
            Return _ParentObject
        End Get
        Set(ByVal Value As Object)
            _ParentObject = Value
        End Set
    End Property
#End Region
#Region " New Property - Port Number "

    Public Property PortNumber() As Object
        Get
            Return _portno
        End Get
        Set(ByVal Value As Object)
            ' Non-numeric values are ignored and the previous port is kept.
            If IsNumeric(Value) Then
                _portno = CInt(Value)
            End If
        End Set
    End Property


#End Region
#Region " StartListener "
    Public Sub StartListener(Optional ByVal PortNo As Object = 0)
        ' A port of 0 keeps the value already set through PortNumber.
        If PortNo <> 0 Then
            _portno = CInt(PortNo)
        End If

        ' Listens only on the first address DNS returns for this machine's host name, not on all
        ' interfaces, so clients must connect to that address.
        Dim LocalAddress As IPAddress = System.Net.Dns.Resolve(System.Net.Dns.GetHostName).AddressList(0)

        oListener = New TcpListener(LocalAddress, _portno)
        oListener.Start()
        bStopListener = False

        Dim ListenThread As New Thread(AddressOf AcceptConnection)
        ' The accept loop runs on its own thread, so StartListener returns at once.
        ListenThread.Start()

    End Sub
#End Region
#Region " ProcessRequest "

    Protected Sub ProcessRequest(ByVal WorkSocket As Net.Sockets.Socket)

        ' VB array bounds are inclusive, so this holds 5001 bytes; a longer message takes
        ' several receives, gathered in Received.
        Dim Buffer(5000) As Byte
        Dim BufferLen As Integer
        Dim Received As New IO.MemoryStream

        Dim thisThread As Thread = Thread.CurrentThread

        Dim Message As String
        Dim RemoteEndPointIP As String

        ' Polls until the peer disconnects or StopListener sets the flag.
        Try
            Do Until bStopListener

                ' check the socket for available data
                If WorkSocket.Available > 0 Then
                    ' if this method gets called, there is at least one character available.
                    ' read the socket and keep the contents of the input stream

                    BufferLen = WorkSocket.Receive(Buffer, Buffer.Length, 0)
                    Received.Write(Buffer, 0, BufferLen)
                ElseIf WorkSocket.Poll(0, SelectMode.SelectRead) AndAlso WorkSocket.Available = 0 Then
                    ' Readable with nothing to read: the peer has closed, so the message is
                    ' whole; each connection delivers exactly one message.
                    If Received.Length > 0 Then
                        SyncLock thisThread
                            ' we have to translate to unicode to read the information
                            Message = Encoding.UTF8.GetString(Received.ToArray())
                            ' Only the sender's address text is kept; the port is dropped.
                            RemoteEndPointIP = CType(WorkSocket.RemoteEndPoint, IPEndPoint).Address.ToString()

                            ' send event to parent object
                            NotifyParentObject(RemoteEndPointIP, Message)

                            RaiseEvent OnMessage(Message)  'If subscription was made  Then raise event
                        End SyncLock
                    End If
                    Exit Do
                End If

                ' check whether the socket is still connected
                ' if it is not, decrement our thread counter and
                ' exit from the thread function

                If WorkSocket.Connected = False Then
                    Exit Do
                End If

            Loop
        Catch ex As SocketException
            ' A connection reset by the peer ends this connection only.
        Finally
            ' Close the socket
            WorkSocket.Close()

            SyncLock Me
                ' Pairs with the increment in AcceptConnection, so the count tracks open request
                ' threads.
                ActiveThreads = ActiveThreads - 1
            End SyncLock
        End Try


    End Sub
#End Region
#Region " NotifyParentObject "
    Private Sub NotifyParentObject(ByVal RemoteEndPointIP As String, ByVal Notification As String)
        ' Notify is late-bound on an Object; if the parent lacks it or it fails, the error is
        ' dropped and OnMessage is still raised.
        On Error Resume Next
        If _ParentObject IsNot Nothing Then _
                _ParentObject.Notify(RemoteEndPointIP, Notification)
    End Sub
#End Region
#Region " AcceptConnection "

    Private Sub AcceptConnection()
        ' Keep accepting new connections from clients until
        ' we are supposed to stop processing
        ' check each new connection to see if our maximum
        ' thread count has been exceeded - if it has,
        ' close the connection immediately

        Do Until bStopListener

            ' sleep a little bit before checking for new connections
            ' also sleeping keeps the thread object from returning
            ' "not responding" to the main thread.
            Thread.Sleep(100)
            If oListener.Pending Then
                ' Because the test is <=, a thread still starts at 500 active, so up to 501 can
                ' run; over the limit the connection stays pending for the next pass.
                If ActiveThreads <= MaxThread Then

                    ' start a new thread and let the class handle
                    ' the connection.  Actually, the use of threads
                    ' in this socket server is significantly different
                    ' than normal multithreading applications.
                    ' really we are just wanting an easy way to handle
                    ' each socket connection separately.  The
                    ' ActiveThreads variable is monitored to
                    ' determine how many connections are currently
                    ' open.

                    ' The connection is accepted here, so the next pass no longer sees it pending.
                    Dim RequestThread As New Thread(AddressOf ProcessRequest)
                    RequestThread.Start(oListener.AcceptSocket())
                    SyncLock Me
                        ActiveThreads = ActiveThreads + 1
                    End SyncLock
                End If
            End If
        Loop


    End Sub
#End Region
#Region " StopListener "
    Public Sub StopListener()

        ' Clearing the parent first means messages handled during shutdown are no longer passed to
        ' it.
        If _ParentObject IsNot Nothing Then
            _ParentObject = Nothing
        End If
        bStopListener = True
        ' Gives the accept loop, which polls every 100 ms, time to see the flag before the
        ' listener stops.
        Thread.Sleep(100)
        oListener.Stop()
        Thread.Sleep(200)
    End Sub
#End Region
#Region " IDisposable Support "

    Protected Sub Dispose(ByVal disposing As Boolean)
    End Sub
#End Region

End Class
