Imports System.Threading

''' <summary>
''' Records the events a player raises, in order, and waits for them.
''' </summary>
Friend NotInheritable Class PlayerRecorder

    ''' <summary>
    ''' The list is also the lock and the monitor, because player events may be raised on other
    ''' threads while a test waits.
    ''' </summary>
    Private ReadOnly _Events As New List(Of String)

    Public Property EndReason As SmxTypes.AudioEndReachedReasonEnum
    Public Property EndDescription As String
    Public Property StoppedPlayed As TimeSpan
    Public Property OpenedDuration As TimeSpan
    Public ReadOnly Property LoopEndedTypes As New List(Of Smx.LoopExitedType)

    Public Sub New(player As SmxPlayer)
        ' The duration is stored before the name is added, so a caller woken by "Opened" can read
        ' it.
        AddHandler player.Opened, Sub(s, e)
                                      OpenedDuration = e.Duration
                                      Add("Opened")
                                  End Sub
        AddHandler player.Cued, Sub(s, e) Add("Cued")
        AddHandler player.Started, Sub(s, e) Add("Started")
        AddHandler player.Paused, Sub(s, e) Add("Paused")
        AddHandler player.Stopped, Sub(s, e)
                                       StoppedPlayed = e.PlayedDuration
                                       Add("Stopped")
                                   End Sub
        AddHandler player.Closed, Sub(s, e) Add("Closed")
        AddHandler player.AudioEndReached, Sub(s, e)
                                               EndReason = e.Reason
                                               EndDescription = e.ReasonDescription
                                               Add("AudioEndReached")
                                           End Sub
        AddHandler player.LoopStarted, Sub(s, e) Add("LoopStarted")
        AddHandler player.LoopEnded, Sub(s, e)
                                         LoopEndedTypes.Add(e.LoopExitType)
                                         Add("LoopEnded")
                                     End Sub
        AddHandler player.MetadataChanged, Sub(s, e) Add("MetadataChanged")
    End Sub

    Private Sub Add(name As String)
        SyncLock _Events
            _Events.Add(name)
            ' Wakes every waiter: each one rechecks its own event name and count.
            Monitor.PulseAll(_Events)
        End SyncLock
    End Sub

    Public Function Count(name As String) As Integer
        SyncLock _Events
            Return _Events.Where(Function(e) e = name).Count()
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits until the event has been raised count times in all.
    ''' </summary>
    Public Function WaitFor(name As String, Optional times As Integer = 1, Optional timeoutSeconds As Integer = 10) As Boolean
        ' The deadline is fixed once. Wakeups for other events then do not extend the total wait.
        Dim deadline As Date = Date.UtcNow.AddSeconds(timeoutSeconds)
        SyncLock _Events
            Do While _Events.Where(Function(e) e = name).Count() < times
                Dim left As TimeSpan = deadline - Date.UtcNow
                ' Monitor.Wait returns False once the remaining time runs out. A last recount then
                ' decides the result, so an event added as time ran out still counts.
                If left <= TimeSpan.Zero OrElse Not Monitor.Wait(_Events, left) Then Return _Events.Where(Function(e) e = name).Count() >= times
            Loop
            Return True
        End SyncLock
    End Function

End Class
