Public Class ArtServiceTests
    Private Const StandIn As String = "http://localhost:8391/artbuyerservice/"

    ''' <summary>
    ''' A shared constructor runs once, before the class is first used. The thread is a background
    ''' thread, so its endless Serve loop does not keep the test process alive.
    ''' </summary>
    Shared Sub New()
        Dim listener = ArtServiceStandIn.Program.Listen(StandIn)
        Dim serving As New Threading.Thread(Sub() ArtServiceStandIn.Program.Serve(listener))
        serving.IsBackground = True
        serving.Start()
    End Sub

    Private Shared Sub AssertTheA100CdRows(ByVal List As DataSet)
        Dim rows = List.Tables(0).Rows
        Assert.Equal(2, rows.Count)
        Assert.Equal({"A100", "CD", "2", "12.50", "2026-11-02"}, rows(0).ItemArray)
        Assert.Equal({"A100", "CD", "5", "9.75", "2026-12-01"}, rows(1).ItemArray)
    End Sub

    Private Shared Function Completion(ByVal Url As String, ByVal State As Object) As EvvaVio.Amazon.ArtService.GetBuyerWaitingListCompletedEventArgs
        Dim service As New EvvaVio.Amazon.ArtService.Service
        service.Url = Url
        Dim result As EvvaVio.Amazon.ArtService.GetBuyerWaitingListCompletedEventArgs = Nothing
        Dim done As New Threading.ManualResetEvent(False)
        AddHandler service.GetBuyerWaitingListCompleted, Sub(sender, e)
                                                             result = e
                                                             done.Set()
                                                         End Sub
        service.GetBuyerWaitingListAsync("A100", "CD", State)
        ' A timeout fails the test instead of hanging it. If the event never fires, result stays
        ' Nothing.
        Assert.True(done.WaitOne(30000))
        Return result
    End Function

    <Fact>
    Public Sub GetBuyerWaitingListBringsTheMatchingRows()
        Dim service As New EvvaVio.Amazon.ArtService.Service
        service.Url = StandIn & "service.asmx"
        AssertTheA100CdRows(service.GetBuyerWaitingList("A100", "CD"))
    End Sub

    <Fact>
    Public Sub GetBuyerWaitingListAsyncBringsTheRowsAndTheUserState()
        Dim state As New Object
        Dim completed = Completion(StandIn & "service.asmx", state)
        Assert.Same(state, completed.UserState)
        AssertTheA100CdRows(completed.Result)
    End Sub

    <Fact>
    Public Sub AnAsyncCallWithNoServiceCompletesWithAnError()
        ' Nothing listens on port 8392, so the call fails. The failure arrives through the
        ' completed event's Error, and reading Result then throws it again.
        Dim completed = Completion("http://localhost:8392/artbuyerservice/service.asmx", Nothing)
        Assert.NotNull(completed.Error)
        Assert.ThrowsAny(Of Exception)(Function() completed.Result)
    End Sub
End Class
