' Serves remote requests against the running queue engine held in _Qae and pushes its active items
' to subscribers. QaeDumpItem checks in order that a database is open, the engine exists and runs,
' and the index is in range, then waits for the engine's dump. SendQaeItemsToSubscribers uses the
' shared _SendQaeItemsToSubscribersTask field so only one send is pending at a time.
Imports GaldeLio.Common5
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Net
Imports System.ServiceModel.Web
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.Data.SqlClient
Imports GaldeLio.Directory5

Partial Public Class PlayoutSvcHost
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutDuplexSvc
    Implements GaldeLio.MyriadPlayoutCore5.RemoteMyriadPlayoutService.IPlayoutSimpleSvc

    Public Delegate Sub LogHistoryItemEventEventHandler(item As AppLogItemStruct)

    ''' <summary>
    ''' Each failed precondition logs its reason and throws a WebFaultException with HTTP 409
    ''' Conflict, so callers see a state error rather than a server fault.
    ''' </summary>
    Public Sub QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) Implements IPlayoutSvcBase.QaeDumpItem
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "QaeDumpItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 1587)
        MetricsWatcher.TrackEvent("QaeDumpItem")

        If _MyriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No database", "QaeDumpItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 1592)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("no database open"), HttpStatusCode.Conflict)
        End If
        If _Qae Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "No qae", "QaeDumpItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 1596)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not created"), HttpStatusCode.Conflict)
        End If
        If Not _Qae.QaeState.IsRunning Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Qae not running", "QaeDumpItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 1601)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("Qae not running"), HttpStatusCode.Conflict)
        End If
        ' Valid indices run from 0 to count minus one, so with 3 active items both 3 and -1 are
        ' rejected.
        If itemIndex < 0 Or itemIndex >= _Qae.ActiveItems.ItemsCount() Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Item not in QAE", "QaeDumpItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 1608)
            Throw New WebFaultException(Of ErrorData)(New ErrorData("Item not in QAE"), HttpStatusCode.Conflict)
        End If

        ' Blocks until the async dump completes, and GetAwaiter.GetResult rethrows any dump
        ' exception unwrapped to the caller.
        _Qae.DumpItemAsync(itemIndex, dumpType, True).GetAwaiter.GetResult()

        ___BRDebug.ExitMethod2(DebugMode.Normal, "result: assumed Ok", "QaeDumpItem", "D:\Developer\Repos\MyriadPlayout5\MyriadPlayout5\ExternalConnections\ServiceConnection\PlayoutSvcHost.vb", 1617)
    End Sub

    Private Function SendQaeItemsToSubscribers() As Boolean
        ' Returns False while an earlier send is still pending, so calls in that window rely on
        ' that task's later snapshot.
        If _SendQaeItemsToSubscribersTask IsNot Nothing AndAlso Not _SendQaeItemsToSubscribersTask.IsCompleted Then Return False

        _SendQaeItemsToSubscribersTask = System.Threading.Tasks.Task.Run(
            Async Function()
                ' The snapshot is taken after the 200 ms wait, so changes made during the delay go
                ' out in this single send.
                Await Task.Delay(200)
                Dim ql As New QaeItems(_QaeActiveItems.GetAllItems)
                ' Errors from the send are discarded so the task still completes and the next call
                ' can start a new send.
                Try
                    SendQaeItemsToSubscribersInternal(ql)
                Catch ex As Exception
                End Try
                Return True
            End Function
        )
        Return True
    End Function


End Class
