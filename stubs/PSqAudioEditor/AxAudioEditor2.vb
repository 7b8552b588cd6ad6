' Stand-in for the Windows Forms host that aximp makes for the ActiveX audio editor control
' (AxPSqAUDIOEDITOR2Lib.AxAudioEditor2, an AxHost), with the classes its events hand on. Here it is a plain
' Windows Forms control holding the stand-in editor object (AudioEditor2.vb): it draws nothing, and raises
' the object's events as its own.
Imports PSqAUDIOEDITOR2Lib

Namespace AxPSqAUDIOEDITOR2Lib

    Public Class _IAudioEditor2Events_BlockOperationEvent
        Public percent As Integer

        Public Sub New(percent As Integer)
            Me.percent = percent
        End Sub
    End Class

    Public Class _IAudioEditor2Events_ChangeMarkerEvent
        Public num As Integer

        Public Sub New(num As Integer)
            Me.num = num
        End Sub
    End Class

    Public Class _IAudioEditor2Events_MeterEvent
        Public levelLeft As Single
        Public levelRight As Single

        Public Sub New(levelLeft As Single, levelRight As Single)
            Me.levelLeft = levelLeft
            Me.levelRight = levelRight
        End Sub
    End Class

    Public Delegate Sub _IAudioEditor2Events_BlockOperationEventHandler(sender As Object, e As _IAudioEditor2Events_BlockOperationEvent)
    Public Delegate Sub _IAudioEditor2Events_ChangeMarkerEventHandler(sender As Object, e As _IAudioEditor2Events_ChangeMarkerEvent)
    Public Delegate Sub _IAudioEditor2Events_MeterEventHandler(sender As Object, e As _IAudioEditor2Events_MeterEvent)

    Public Class AxAudioEditor2
        Inherits Windows.Forms.Control

        ''' <summary>
        ''' The editor object is created along with this control, so GetOcx returns it at once. In
        ''' the aximp host, the ActiveX object exists only after the control has been created, and
        ''' GetOcx gives null before that.
        ''' </summary>
        Private WithEvents _Ocx As New AudioEditor2

        Public Event BlockOperation As _IAudioEditor2Events_BlockOperationEventHandler
        Public Event ChangeMarker As _IAudioEditor2Events_ChangeMarkerEventHandler
        Public Event Meter As _IAudioEditor2Events_MeterEventHandler
        Public Event ChangePlayPosition As EventHandler
        Public Event ChangePosition As EventHandler
        Public Event EndOperation As EventHandler
        Public Event EndPlay As EventHandler

        Public Sub New()
            _Ocx.Host = Me
        End Sub

        ''' <summary>
        ''' The control's object (a PSqAUDIOEDITOR2Lib.AudioEditor2).
        ''' </summary>
        Public Function GetOcx() As Object
            Return _Ocx
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _Ocx.Close()
            MyBase.Dispose(disposing)
        End Sub

        Private Sub Ocx_BlockOperation(percent As Integer) Handles _Ocx.BlockOperation
            RaiseEvent BlockOperation(Me, New _IAudioEditor2Events_BlockOperationEvent(percent))
        End Sub

        Private Sub Ocx_ChangeMarker(num As Integer) Handles _Ocx.ChangeMarker
            RaiseEvent ChangeMarker(Me, New _IAudioEditor2Events_ChangeMarkerEvent(num))
        End Sub

        Private Sub Ocx_Meter(levelLeft As Single, levelRight As Single) Handles _Ocx.Meter
            RaiseEvent Meter(Me, New _IAudioEditor2Events_MeterEvent(levelLeft, levelRight))
        End Sub

        Private Sub Ocx_ChangePlayPosition() Handles _Ocx.ChangePlayPosition
            RaiseEvent ChangePlayPosition(Me, EventArgs.Empty)
        End Sub

        Private Sub Ocx_ChangePosition() Handles _Ocx.ChangePosition
            RaiseEvent ChangePosition(Me, EventArgs.Empty)
        End Sub

        Private Sub Ocx_EndOperation() Handles _Ocx.EndOperation
            RaiseEvent EndOperation(Me, EventArgs.Empty)
        End Sub

        Private Sub Ocx_EndPlay() Handles _Ocx.EndPlay
            RaiseEvent EndPlay(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
