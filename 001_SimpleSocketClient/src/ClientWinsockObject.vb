Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices

<ComVisible(True)> _
Public Class ClientWinsockObject
    '-----------------------------------------------------------------
    'ClientWinsockObject
    'This class send a message to a TCPIP port on another computer
    'across the network
    '-----------------------------------------------------------------

#Region " Private Variables "
    'Instance of the thread that will connect to a socket on the
    'addressed machine so we can send the text message passed in
    Private ClientThread As Thread

    'The port number
    Private TCPIPPortNo As Integer

    'The IP address of the computer to send to
    Private DestinationComputer As String

    Private mMessage As String


#End Region
#Region " Send "

    Public Sub Send(ByVal MachineName As String, ByVal PortNumber As Object, ByVal Message As String)
        ' Four dot-separated parts are taken as an IP address and not resolved.
        If Split(MachineName, ".").Length = 4 Then
            'An IP address was passed in
            DestinationComputer = MachineName
        Else
            'The name of the computer or LOCALHOST was passed in
            'Resolve it
            If UCase(MachineName) = "LOCALHOST" Then
                ' LOCALHOST in any case becomes this host's first DNS address, the same address
                ' the server listens on, not the loopback address.
                DestinationComputer _
                    = System.Net.Dns.Resolve(System.Net.Dns.GetHostName()).AddressList(0).ToString()
            Else
                DestinationComputer _
                    = System.Net.Dns.Resolve(MachineName).AddressList(0).ToString()
            End If

        End If

        'the port number passed in
        If IsNumeric(PortNumber) Then
            ' A non-numeric port keeps the previous value, 0 on first use.
            TCPIPPortNo = CInt(PortNumber)
        End If

        mMessage = Message

        'a copy of this object passes destination, port and message to the worker thread,
        'so a second Send can't replace them under it
        ClientThread = New Thread(AddressOf CType(MemberwiseClone(), ClientWinsockObject).StartClient)

        'send the data to the socket
        ClientThread.Start()


    End Sub

#End Region
#Region " StartClient "

    Protected Sub StartClient()
        'This method runs inside of a worker thread
        'so we don't worry about waiting on a response
        'as if the other thead is busy it is fine This thread
        'will only wait and block... it shouldn't create any problem

        Dim oTcpClient As TcpClient = Nothing

        ' Connect or write failures are only printed to the console; the caller is never told.
        Try
            oTcpClient = New TcpClient
            oTcpClient.Connect(DestinationComputer, TCPIPPortNo)
            'write the mMessage to the socket

            Dim Buff() As Byte
            Buff = Encoding.UTF8.GetBytes(mMessage)
            oTcpClient.GetStream.Write(Buff, 0, Buff.Length)

        Catch ex As Exception
            Console.WriteLine("Can't send:" & mMessage)
        Finally
            ' Closes the connection and ends this worker thread in every case.
            If oTcpClient IsNot Nothing Then oTcpClient.Close()
            Thread.CurrentThread.Abort()
        End Try

    End Sub
#End Region

End Class
