''' <summary>
''' Drives ParserObject against the SQLite-backed SysDataSrv and checks what reaches its subscriber,
''' its DataFetchComplete event and its InProgress flag. The Recorder subscriber puts each
''' notification into a blocking queue, and the test thread drains it with NextHeard, so results
''' that arrive on another thread are awaited for at most five seconds. Completed is set by the
''' event handler. The cancel test uses the Recorder's Hold to pin a fetch inside Notify before it
''' calls Cancel.
''' </summary>
Public Class ParserObjectTests
    ''' <summary>Subscriber that records what it hears; with Hold set, its first Notify blocks
    ''' until Release.</summary>
    Public Class Recorder
        Public ReadOnly Heard As New Concurrent.BlockingCollection(Of Object)
        Public ReadOnly Entered As New ManualResetEventSlim
        Public ReadOnly Release As New ManualResetEventSlim
        Public Hold As Boolean
        Public Worker As Thread

        Public Sub Notify(ByVal Recordset As Object)
            ' A null recordset is stored as the string "Nothing", because NextHeard's own Nothing
            ' already means that nothing arrived in time.
            Heard.Add(If(Recordset, "Nothing"))
            ' Only the first Notify blocks, and Worker keeps its thread so the cancel test can
            ' check that the thread ends.
            If Hold AndAlso Not Entered.IsSet Then
                Worker = Thread.CurrentThread
                Entered.Set()
                Release.Wait()
            End If
        End Sub

        Public Sub NotifyError(ByVal Number As Object, ByVal Source As String, ByVal Description As String)
            Heard.Add("Error: " & Description)
        End Sub
    End Class

    Private ReadOnly Subscriber As New Recorder
    Private ReadOnly Completed As New ManualResetEventSlim
    Private WithEvents Parser As New ParserObject With {.Server = "localhost", .Subscriber = Subscriber}

    Private Sub Parser_DataFetchComplete(ByVal vData As Object) Handles Parser.DataFetchComplete
        Completed.Set()
    End Sub

    Private Function NextHeard() As Object
        Dim Item As Object = Nothing
        Subscriber.Heard.TryTake(Item, 5000)
        Return Item
    End Function

    <Fact>
    Public Sub GetRecordsetHandsTheLimitedRowsToTheSubscriber()
        Parser.GetRecordset("", "SELECT Name FROM Students ORDER BY Id", 2)
        Dim Table As DataTable = NextHeard()
        Assert.Equal({"Ada Lovelace", "Alan Turing"}, Table.Rows.Cast(Of DataRow).Select(Function(Row) Row(0)))
        Assert.True(Completed.Wait(5000))
        Assert.True(SpinWait.SpinUntil(Function() Not Parser.InProgress, 5000))
    End Sub

    <Fact>
    Public Sub FailingQueryReachesNotifyErrorOnly()
        Parser.GetRecordset("", "SELECT * FROM Missing")
        Assert.True(SpinWait.SpinUntil(Function() Not Parser.InProgress, 5000))
        Assert.Equal(1, Subscriber.Heard.Count)
        Assert.Contains("no such table: Missing", NextHeard())
    End Sub

    <Fact>
    Public Sub CancelEndsAFetchInFlight()
        Subscriber.Hold = True
        Parser.GetRecordset("", "SELECT Name FROM Students")
        Assert.True(Subscriber.Entered.Wait(5000))
        Assert.True(Parser.InProgress)
        Assert.IsType(Of DataTable)(NextHeard())
        Try
            Parser.Cancel()
            Assert.Equal("Nothing", NextHeard())
            Assert.True(Completed.IsSet)
            Assert.False(Parser.InProgress)
            ' Release is only set in Finally, so this expects the held worker thread to end while
            ' Release is still unset.
            Assert.True(Subscriber.Worker.Join(5000))
            Assert.Equal(0, Subscriber.Heard.Count)
        Finally
            Subscriber.Release.Set()
        End Try
    End Sub
End Class
