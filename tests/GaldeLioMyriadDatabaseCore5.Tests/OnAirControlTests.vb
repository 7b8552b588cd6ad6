''' <summary>
''' On-air control of a station that two playout programs (studios A and B) play.
''' </summary>
Public Class OnAirControlTests
    Implements IDisposable

    ''' <summary>
    ''' Checks that on-air control of station 1 passes from one location to another. Each test gets
    ''' a new StationTestDatabase, disposed afterwards, and opens it twice, as Studio A and Studio
    ''' B. The steps must run in this order: A sets a lock level and takes control, B's request
    ''' stays pending, and A reads that request. B then turns on database notifications, A releases
    ''' control, and B is expected to become controller through those notifications, without making
    ''' any further call.
    ''' </summary>
    Private ReadOnly _Radio As New StationTestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        _Radio.Dispose()
    End Sub

    <Fact>
    Public Sub ControlPassesToTheStudioThatAskedWhenTheControllerReleasesIt()
        Dim studioA As MyriadDatabase = _Radio.Open("Studio A"), studioB As MyriadDatabase = _Radio.Open("Studio B")
        Dim controlA As OnAirControl = DirectCast(studioA.GetSharedPlayoutLog(1, True), MyriadLog).OnAirControl
        Dim controlB As OnAirControl = DirectCast(studioB.GetSharedPlayoutLog(1, True), MyriadLog).OnAirControl
        Dim statusesB As New Collections.Concurrent.ConcurrentQueue(Of String)
        ' Status changes may arrive on other threads, so they go into a concurrent queue. The
        ' final check expects exactly requested, then controlled, in that order.
        AddHandler controlB.StatusChangedEvent, Sub(sender, newStatus) statusesB.Enqueue(newStatus.ToString())

        controlA.LockLevel = 1
        Assert.True(controlA.RequestOnAirControl(OnAirControl.RequestReasonEnum.ManuallySelected, True))
        Assert.True(controlA.IsController)
        ' A holds control locked, so B's request waits, and A is told of it.
        Assert.True(controlB.RequestOnAirControl(OnAirControl.RequestReasonEnum.Button_on_console, True))
        Assert.Equal(OnAirControl.StatusEnum.requested, controlB.Status)
        controlA.ReadCurrentController(True)
        Assert.True(controlA.IsControlRequested)

        controlB.RequestDatabaseNotifications()
        controlA.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.TakenOff, True)
        Assert.Equal(OnAirControl.StatusEnum.released, controlA.Status)
        Dim waited As Stopwatch = Stopwatch.StartNew()
        ' Polls every 100 ms for up to 10 seconds. If control never passes, the loop ends and the
        ' assertions below fail instead of the test hanging.
        Do Until controlB.IsController OrElse waited.Elapsed.TotalSeconds > 10
            Threading.Thread.Sleep(100)
        Loop
        controlB.DatabaseNotificationsEnabled = False
        Assert.Equal({"requested", "controlled"}, statusesB)
        Assert.Equal("Studio B (Test)", studioA.ReadOnAirController(1, True).LocationName)
    End Sub

End Class
