Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' The fields ImportInfoFromPlayout4Window copies from the legacy database into the selected items.
''' </summary>
Public Class ImportInfoFromPlayout4Params
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by SetOption with the changed property's name, and only when a value actually
    ''' changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Holds one entry per option property, keyed by that property's name. A property that was
    ''' never set has no entry and reads as False.
    ''' </summary>
    Private ReadOnly _Options As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' When no name is passed, CallerMemberName fills in the calling property's name, so each
    ''' property getter reads its own entry. ContainsKey is checked first, so an unset option
    ''' returns False instead of throwing.
    ''' </summary>
    Private Function GetOption(<CallerMemberName> Optional name As String = "") As Boolean
        Return _Options.ContainsKey(name) AndAlso _Options(name)
    End Function

    Private Sub SetOption(value As Boolean, <CallerMemberName> Optional name As String = "")
        ' Because the comparison goes through GetOption, setting False on an option that was never
        ' set returns here without adding an entry or raising the event. Repeating the current
        ' value does the same.
        If GetOption(name) = value Then Return
        _Options(name) = value
        ' The event carries the property name, so only bindings on that one property refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public ReadOnly Property HasAnyImportOptions As Boolean
        Get
            ' An entry set back to False stays in the dictionary but does not count. For example,
            ' ImportTitle set True and then False leaves this False again.
            Return _Options.ContainsValue(True)
        End Get
    End Property

    ''' <summary>
    ''' Each option chosen, as 1, for the metrics.
    ''' </summary>
    Public Function GetMetrics() As Dictionary(Of String, Double)
        ' Only options that are now True are kept, each mapped to 1.0. With ImportTitle and
        ' ImportYear chosen the result is {ImportTitle: 1, ImportYear: 1}, and with none chosen it
        ' is empty.
        Return _Options.Where(Function(o) o.Value).ToDictionary(Function(o) o.Key, Function(o) 1.0)
    End Function

    ''' <summary>
    ''' Neither accessor passes a name, so the compiler supplies ImportTitle as the key. Every
    ''' property below follows the same pattern.
    ''' </summary>
    Public Property ImportTitle As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportArtists As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportDisplayAs As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportAlbum As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportIsSweeper As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportItemType As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCategory As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportYear As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportHourRestrictions As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportRunDates As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportDescription As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    ''' <summary>
    ''' The dictionary key is the property name itself, and so is the metric name GetMetrics
    ''' reports. Renaming any of these properties changes both.
    ''' </summary>
    Public Property ImportCRTitle As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRPerformer As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRISRC As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRRecordingNumber As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRRecordLabel As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRComposer As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRPublisher As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRPromoter As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRLicense As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRLyricist As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    ''' <summary>
    ''' The three custom options are separate keys and toggle independently of each other.
    ''' </summary>
    Public Property ImportCRCustom1 As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRCustom2 As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

    Public Property ImportCRCustom3 As Boolean
        Get
            Return GetOption()
        End Get
        Set(value As Boolean)
            SetOption(value)
        End Set
    End Property

End Class
