' Listens on the port given first, sends each further argument to it through LOCALHOST and
' prints every message as the parent object hears it.
Module Program
    Private ReadOnly Arrived As New Threading.SemaphoreSlim(0)

    Public Class Parent
        Public Sub Notify(ByVal Sender As String, ByVal Message As String)
            Console.WriteLine(Sender & ": " & Message)
            Arrived.Release()
        End Sub
    End Class

    Sub Main(ByVal Args() As String)
        Dim Server As New ServerWinsockObject
        Server.ParentObject = New Parent
        Server.StartListener(Args(0))
        Dim Client As New ClientWinsockObject
        For Each Text As String In Args.Skip(1)
            Client.Send("LOCALHOST", Args(0), Text)
            If Not Arrived.Wait(5000) Then Console.WriteLine("Not received: " & Text)
        Next
        Server.StopListener()
    End Sub
End Module
