' Fetches the rows of the SQL given first, at most the number given second (0 or none for all),
' through a ParserObject, and prints them as its subscriber hears them.
Module Program
    Public Class Subscriber
        Public Sub Notify(ByVal Recordset As Object)
            If Recordset Is Nothing Then
                Console.WriteLine("No recordset")
                Return
            End If
            For Each Row As DataRow In Recordset.Rows
                Console.WriteLine(String.Join(" | ", Row.ItemArray))
            Next
        End Sub

        Public Sub NotifyError(ByVal Number As Object, ByVal Source As String, ByVal Description As String)
            Console.WriteLine("Error " & Number & " in " & Source & ": " & Description)
        End Sub
    End Class

    Sub Main(ByVal Args() As String)
        Dim Parser As New ParserObject
        Parser.Server = "localhost"
        Parser.Subscriber = New Subscriber
        Parser.GetRecordset("", Args(0), If(Args.Length > 1, Args(1), 0))
        Do While Parser.InProgress
            Threading.Thread.Sleep(50)
        Loop
    End Sub
End Module
