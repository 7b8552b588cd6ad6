' Holds the observable state of one DRAirLite channel: cue, on-air, fader, cough, communication
' and module flags, plus a source selection and a track state typed from NativeMethods. Every
' setter compares the incoming value with the stored one through Equals and, only when they
' differ, stores it and raises PropertyChanged with the property's name, so listeners such as data
' bindings refresh once per real change and never for a repeated value. With no constructor, all
' flags start False and the two NativeMethods values start at their types' defaults.
Imports System.ComponentModel

Namespace DRAirLite
Public Class DRAirliteChannel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend lets subclasses and other code in the assembly raise the event directly;
    ''' RaiseEvent does nothing when no handler is attached, and handlers run synchronously on the
    ''' setter's thread.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _IsCueActive As Boolean
    Public Property IsCueActive As Boolean
        Get
            Return Me._IsCueActive
        End Get
        Set
            ' Setting True twice in a row raises the event only for the first call, because the
            ' second finds the stored value already equal.
            If (Not Me._IsCueActive.Equals(Value)) Then
                Me._IsCueActive = Value
                ' The string must match the property name exactly for binding listeners to react,
                ' so renaming the property means updating this literal too.
                Me.NotifyPropertyChanged("IsCueActive")
            End If
        End Set
    End Property

    Private _IsChannelOn As Boolean
    Public Property IsChannelOn As Boolean
        Get
            Return Me._IsChannelOn
        End Get
        Set
            If (Not Me._IsChannelOn.Equals(Value)) Then
                Me._IsChannelOn = Value
                Me.NotifyPropertyChanged("IsChannelOn")
            End If
        End Set
    End Property

    Private _IsVtChannel As Boolean
    Public Property IsVtChannel As Boolean
        Get
            Return Me._IsVtChannel
        End Get
        Set
            If (Not Me._IsVtChannel.Equals(Value)) Then
                Me._IsVtChannel = Value
                Me.NotifyPropertyChanged("IsVtChannel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the Boolean flags, this field's starting value is whatever default its NativeMethods
    ''' type has, so code should not assume a particular source before the first assignment.
    ''' </summary>
    Private _SourceSelection As NativeMethods.SrcSelID
    Public Property SourceSelection As NativeMethods.SrcSelID
        Get
            Return Me._SourceSelection
        End Get
        Set
            If (Not Me._SourceSelection.Equals(Value)) Then
                Me._SourceSelection = Value
                Me.NotifyPropertyChanged("SourceSelection")
            End If
        End Set
    End Property

    Private _IsFaderUp As Boolean
    Public Property IsFaderUp As Boolean
        Get
            Return Me._IsFaderUp
        End Get
        Set
            If (Not Me._IsFaderUp.Equals(Value)) Then
                Me._IsFaderUp = Value
                Me.NotifyPropertyChanged("IsFaderUp")
            End If
        End Set
    End Property

    Private _IsCoughing As Boolean
    Public Property IsCoughing As Boolean
        Get
            Return Me._IsCoughing
        End Get
        Set
            If (Not Me._IsCoughing.Equals(Value)) Then
                Me._IsCoughing = Value
                Me.NotifyPropertyChanged("IsCoughing")
            End If
        End Set
    End Property

    Private _IsCommunicating As Boolean
    Public Property IsCommunicating As Boolean
        Get
            Return Me._IsCommunicating
        End Get
        Set
            If (Not Me._IsCommunicating.Equals(Value)) Then
                Me._IsCommunicating = Value
                Me.NotifyPropertyChanged("IsCommunicating")
            End If
        End Set
    End Property

    Private _ModuleState As Boolean
    Public Property ModuleState As Boolean
        Get
            Return Me._ModuleState
        End Get
        Set
            If (Not Me._ModuleState.Equals(Value)) Then
                Me._ModuleState = Value
                Me.NotifyPropertyChanged("ModuleState")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning the same TrackID again raises nothing, so listeners see only transitions between
    ''' track states, not each time the state is reported.
    ''' </summary>
    Private _TrackState As NativeMethods.TrackID
    Public Property TrackState As NativeMethods.TrackID
        Get
            Return Me._TrackState
        End Get
        Set
            If (Not Me._TrackState.Equals(Value)) Then
                Me._TrackState = Value
                Me.NotifyPropertyChanged("TrackState")
            End If
        End Set
    End Property
End Class
End Namespace
