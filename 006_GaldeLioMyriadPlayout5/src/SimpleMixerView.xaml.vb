' Shows whether one mixer input is on or off as a smart-display tile, by pushing text, an image
' and a background colour into a SmartDisplayViewModel. Settings come in through SetXml and go
' back out through GetXml under a mixerViewSettings element, with the view model's own settings
' nested inside. Once a MixerInterface is assigned, its fader and mic-live events lead into
' SetDisplay, as does UpdateDisplay for the current state. SetDisplay picks the on or off values
' and applies them on the UI thread. ChannelIndex 0 follows the mixer's mic-live flag, and 1 and
' up follow one channel's fader, counting from 1.
Imports GaldeLio.Common5
Imports System.ComponentModel
Imports GaldeLio.MyriadPlayoutCore5
Imports System.Xml.Linq
Imports GaldeLio.MyriadDatabaseCore5
Imports System.IO

''' <summary>
''' A base class for implementing a smart display view that can represent one input of the mixer.
''' </summary>
''' <remarks></remarks>
Public Class SimpleMixerView : Implements IViewTileMixer
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for propName. The setters below call it when the new value differs
    ''' from the stored one, or when nothing was stored before.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            Return False
        End Get
    End Property
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
    Public Overridable ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return "SimpleMixerView"
        End Get
    End Property
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    Public ReadOnly Property MetricsWatcher As GaldeLio.Common5.Metrics.ViewWatcher = New GaldeLio.Common5.Metrics.ViewWatcher(Me) Implements IViewTile.MetricsWatcher
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut

    End Sub
    Public Sub StartTile() Implements IViewTile.StartTile
    End Sub
    Public Sub RestartTile() Implements IViewTile.RestartTile
    End Sub
    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile

    End Sub
    ''' <summary>
    ''' Folder that FullImageLocationOn and FullImageLocationOff join relative image paths to.
    ''' SetXml assigns it first, even when x is Nothing.
    ''' </summary>
    Private _LayoutBasePath As String
    ''' <summary>
    ''' Loads tile settings from x. Missing text and image entries fall back to the defaults passed
    ''' to ReadSettingFromXml, a missing channel element means channel 0, and a missing colour
    ''' element clears that colour. Returns False when x is Nothing or when the view model rejects
    ''' its section, and refreshes the display only on success.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IXMLStorable.SetXml
        _LayoutBasePath = layoutBasePath
        If x Is Nothing Then
            Return False
        Else
            ' Get the channel element
            Dim channelElement As XElement = x.Elements("channel").FirstOrDefault
            If channelElement Is Nothing Then
                ChannelIndex = 0
            Else
                ChannelIndex = XmlFn.ReadSettingFromXml(channelElement, "index", 0)
            End If
            TextValueOn = XmlFn.ReadSettingFromXml(x, "textValueOn", "Mic On")
            TextValueOff = XmlFn.ReadSettingFromXml(x, "textValueOff", "Mic Off")
            ImageLocationOn = XmlFn.ReadSettingFromXml(x, "imageLocationOn", "")
            ImageLocationOff = XmlFn.ReadSettingFromXml(x, "imageLocationOff", "")

            Dim backgroundColorOnElement As XElement = x.Elements("backgroundColorOn").FirstOrDefault
            If backgroundColorOnElement Is Nothing Then
                BackgroundColorOn = Nothing
            Else
                ' A colour string that ColorConverter cannot parse is reported without rethrowing,
                ' and BackgroundColorOn keeps its previous value.
                Try
                    BackgroundColorOn = CType(System.Windows.Media.ColorConverter.ConvertFromString(backgroundColorOnElement.Value), System.Nullable(Of System.Windows.Media.Color))
                Catch ex As Exception
                    ___BRDebug.ReportError("reading the backgroundColorOn setting from the Layout file into the SimpleMixerView ", ex, False)
                End Try
            End If

            Dim backgroundColorOffElement As XElement = x.Elements("backgroundColorOff").FirstOrDefault
            If backgroundColorOffElement Is Nothing Then
                BackgroundColorOff = Nothing
            Else
                ' As above, a bad value is reported and BackgroundColorOff keeps its previous
                ' value.
                Try
                    BackgroundColorOff = CType(System.Windows.Media.ColorConverter.ConvertFromString(backgroundColorOffElement.Value), System.Nullable(Of System.Windows.Media.Color))
                Catch ex As Exception
                    ___BRDebug.ReportError("reading the backgroundColorOff setting from the Layout file into the SimpleMixerView ", ex, False)
                End Try
            End If

            ' Get the smartDisplaySettings element
            Dim smartDisplaySettingsElement As XElement = x.Elements("smartDisplaySettings").FirstOrDefault
            ' The smartDisplaySettings element may be absent, so the view model's SetXml can
            ' receive Nothing, and its result decides what this method returns.
            If ViewModel.SetXml(smartDisplaySettingsElement, layoutBasePath) Then
                ' Ensure we don't keep a reference of the image
                ViewModel.ImageLocation = ""
                UpdateDisplay()
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes the fields in the same layout that SetXml reads, so a saved tile reloads with the
    ''' same settings.
    ''' </summary>
    Public Function GetXml() As XElement Implements IXMLStorable.GetXml
        Dim result As XElement = New XElement("mixerViewSettings")

        ' Channel element
        Dim channelElement As XElement = New XElement("channel")
        channelElement.Add(XmlFn.ToXElement(_ChannelIndex, "index"))
        result.Add(channelElement)

        result.Add(XmlFn.ToXElementCData(_ImageLocationOn, "imageLocationOn"))
        result.Add(XmlFn.ToXElementCData(_ImageLocationOff, "imageLocationOff"))

        result.Add(XmlFn.ToXElementCData(_TextValueOn, "textValueOn"))
        result.Add(XmlFn.ToXElementCData(_TextValueOff, "textValueOff"))
        ' Adding Nothing to an XElement is ignored, so an unset colour writes no element. SetXml
        ' then reads the missing element back as Nothing, which keeps the round trip intact even
        ' though BackgroundColorOn starts as red.
        result.Add(If(_BackgroundColorOn Is Nothing, Nothing, XmlFn.ToXElement(_BackgroundColorOn.Value, "backgroundColorOn")))
        result.Add(If(_BackgroundColorOff Is Nothing, Nothing, XmlFn.ToXElement(_BackgroundColorOff.Value, "backgroundColorOff")))
        result.Add(_ViewModel.GetXml)

        Return result
    End Function

    Public Property ViewModel As SmartDisplayViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As SmartDisplayViewModel)
            ' Notifies when the old model was Nothing or differs by Equals. Assigning an equal
            ' model again is silent.
            If (_ViewModel Is Nothing OrElse Not (_ViewModel.Equals(value))) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property
    Private _ViewModel As SmartDisplayViewModel
    Public Property ChannelIndex As Integer
        Get
            Return _ChannelIndex
        End Get
        Set(value As Integer)
            If (Not (_ChannelIndex.Equals(value))) Then
                _ChannelIndex = value
                NotifyPropertyChanged("ChannelIndex")
            End If
        End Set
    End Property
    Private _ChannelIndex As Integer
    Public Property TextValueOff As String
        Get
            Return _TextValueOff
        End Get
        Set(value As String)
            ' When the stored text is Nothing, the new value is always taken and notified, even if
            ' it is Nothing too. The other string setters follow the same rule.
            If (_TextValueOff Is Nothing OrElse Not (_TextValueOff.Equals(value))) Then
                _TextValueOff = value
                NotifyPropertyChanged("TextValueOff")
            End If
        End Set
    End Property
    Private _TextValueOff As String = "Mic Off"
    Public Property TextValueOn As String
        Get
            Return _TextValueOn
        End Get
        Set(value As String)
            If (_TextValueOn Is Nothing OrElse Not (_TextValueOn.Equals(value))) Then
                _TextValueOn = value
                NotifyPropertyChanged("TextValueOn")
            End If
        End Set
    End Property
    Private _TextValueOn As String = "Mic On"
    Public Property ImageLocationOff As String
        Get
            Return _ImageLocationOff
        End Get
        Set(value As String)
            If (_ImageLocationOff Is Nothing OrElse Not (_ImageLocationOff.Equals(value))) Then
                _ImageLocationOff = value
                NotifyPropertyChanged("ImageLocationOff")
                ' FullImageLocationOff is derived from this field, so bindings to the resolved
                ' path are told to refresh as well.
                NotifyPropertyChanged("FullImageLocationOff")
            End If
        End Set
    End Property
    Private _ImageLocationOff As String
    ''' <summary>
    ''' Resolves ImageLocationOff: a blank value gives "", a rooted path is returned unchanged, and
    ''' a relative path is joined to the layout folder, so base "D:\Layouts" with "mic.png" gives
    ''' "D:\Layouts\mic.png". Any exception from Path, such as one from a Nothing base folder,
    ''' yields "".
    ''' </summary>
    Public ReadOnly Property FullImageLocationOff As String
        Get
            If String.IsNullOrWhiteSpace(_ImageLocationOff) Then
                Return ""
            Else
                Try
                    If Path.IsPathRooted(_ImageLocationOff) Then
                        Return _ImageLocationOff
                    Else
                        Return Path.Combine(_LayoutBasePath, _ImageLocationOff)
                    End If
                Catch ex As Exception
                    Return ""
                End Try
            End If
        End Get
    End Property
    Public Property ImageLocationOn As String
        Get
            Return _ImageLocationOn
        End Get
        Set(value As String)
            If (_ImageLocationOn Is Nothing OrElse Not (_ImageLocationOn.Equals(value))) Then
                _ImageLocationOn = value
                NotifyPropertyChanged("ImageLocationOn")
                NotifyPropertyChanged("FullImageLocationOn")
            End If
        End Set
    End Property
    Private _ImageLocationOn As String
    ''' <summary>
    ''' Same resolution as FullImageLocationOff, applied to ImageLocationOn.
    ''' </summary>
    Public ReadOnly Property FullImageLocationOn As String
        Get
            If String.IsNullOrWhiteSpace(_ImageLocationOn) Then
                Return ""
            Else
                Try
                    If Path.IsPathRooted(_ImageLocationOn) Then
                        Return _ImageLocationOn
                    Else
                        Return Path.Combine(_LayoutBasePath, _ImageLocationOn)
                    End If
                Catch ex As Exception
                    Return ""
                End Try
            End If
        End Get
    End Property
    Public Property BackgroundColorOff As System.Nullable(Of System.Windows.Media.Color)
        Get
            Return _BackgroundColorOff
        End Get
        Set(value As System.Nullable(Of System.Windows.Media.Color))
            ' With no current colour the setter always assigns and notifies, so clearing a colour
            ' that is already clear still raises PropertyChanged.
            If (Not _BackgroundColorOff.HasValue OrElse Not _BackgroundColorOff.Equals(value)) Then
                _BackgroundColorOff = value
                NotifyPropertyChanged("BackgroundColorOff")
            End If
        End Set
    End Property
    Private _BackgroundColorOff As System.Nullable(Of System.Windows.Media.Color)
    Public Property BackgroundColorOn As System.Nullable(Of System.Windows.Media.Color)
        Get
            Return _BackgroundColorOn
        End Get
        Set(value As System.Nullable(Of System.Windows.Media.Color))
            If (Not _BackgroundColorOn.HasValue OrElse Not _BackgroundColorOn.Equals(value)) Then
                _BackgroundColorOn = value
                NotifyPropertyChanged("BackgroundColorOn")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Red unless SetXml replaces it. The off colour has no default, and SetDisplay falls back to a
    ''' theme resource when it is unset.
    ''' </summary>
    Private _BackgroundColorOn As System.Nullable(Of System.Windows.Media.Color) = System.Windows.Media.Colors.Red

    ''' <summary>
    ''' Creates the view model after InitializeComponent. The ViewModel setter raises
    ''' PropertyChanged, so bindings declared in XAML pick up the new model.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ViewModel = New SmartDisplayViewModel()
    End Sub
    Private Sub Me_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ___BRDebug.EnterMethod()
        ' WPF formats bound values with the element's Language, which otherwise defaults to en-US,
        ' so numbers and dates here follow the current thread culture.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Declared WithEvents, so assigning a new mixer moves the Handles subscriptions below from the
    ''' old instance to the new one.
    ''' </summary>
    Private WithEvents _MixerInterface As MixerInterface
    Public Property MixerInterface As MixerInterface Implements IViewTileMixer.MixerInterface
        Get
            Return _MixerInterface
        End Get
        Set(Value As MixerInterface)
            ' A change refreshes the display at once rather than waiting for the next mixer event.
            ' Assigning Nothing shows the not-configured state.
            If _MixerInterface Is Nothing OrElse Not _MixerInterface.Equals(Value) Then
                _MixerInterface = Value
                NotifyPropertyChanged("MixerInterface")
                UpdateDisplay()
            End If
        End Set
    End Property

    Private Sub _MixerInterface_ChannelFaderStateChangeEvent(sender As MixerInterface, e As MixerInterface.ChannelChangeEventArgs) Handles _MixerInterface.ChannelFaderStateChangeEvent
        If sender IsNot Nothing AndAlso e IsNot Nothing Then
            ' Event channel indices start at 0 while ChannelIndex starts at 1, so ChannelIndex 3
            ' reacts to e.ChannelIndex 2. A tile on 0 never matches here and follows mic-live
            ' instead.
            If _ChannelIndex = e.ChannelIndex + 1 Then
                ' The fader counts as on when the fsActive bit is set in FaderState.
                SetDisplay((e.ChannelState.FaderState And FaderStates.fsActive) > 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the display from the mixer's current state rather than from an event. It runs after
    ''' settings load and after a mixer is assigned, and without a mixer it shows a "(Not
    ''' configured)" placeholder.
    ''' </summary>
    Private Sub UpdateDisplay()
        If MixerInterface Is Nothing Then
            Me.Dispatcher.Invoke(
            Sub()
                With ViewModel
                    .TextValue = "(Not configured)"
                    .Image = CType(FindResource("MicrophoneCross512Image"), ImageSource)
                    .BackgroundColor = CType(FindResource("MainWindowTabBackgroundColor"), System.Windows.Media.Color?)
                End With
            End Sub)
        Else
            If ChannelIndex = 0 Then
                ' when channelIndex is zero we represent the mixers MicLiveActive property
                SetDisplay(MixerInterface.MicLiveActive)
            ElseIf ChannelIndex <= MixerInterface.ChannelStates.Count Then
                ' Channels 1 to ChannelStates.Count map to entries 0 to Count - 1. A higher
                ' ChannelIndex takes the branch below and shows off.
                SetDisplay((MixerInterface.ChannelStates(_ChannelIndex - 1).FaderState And FaderStates.fsActive) > 0)
            Else
                SetDisplay(False)
            End If
        End If
    End Sub
    Private Sub _MixerInterface_MicLiveActiveChangeEvent(sender As MixerInterface, e As MixerInterface.MicLiveActiveChangeEventArgs) Handles _MixerInterface.MicLiveActiveChangeEvent
        ' Only a tile on channel 0 or below follows the mic-live flag.
        If _ChannelIndex <= 0 Then
            SetDisplay(e.MicLiveActive)
        End If
    End Sub

    ''' <summary>
    ''' Applies the on or off text, image and colour to the view model. Dispatcher.Invoke runs this
    ''' synchronously on the control's UI thread, so mixer events raised on other threads can still
    ''' update the bound view model.
    ''' </summary>
    Private Sub SetDisplay(value As Boolean)
        Me.Dispatcher.Invoke(
        Sub()
            With ViewModel
                If (value) Then
                    .TextValue = _TextValueOn
                    ' VB string comparison treats Nothing as "", so this is true only for a
                    ' non-empty path. Otherwise the built-in microphone image is used.
                    If _ImageLocationOn > "" Then
                        .ImageLocation = FullImageLocationOn
                    Else
                        .Image = CType(FindResource("Microphone512Image"), ImageSource)
                    End If
                    ' Assigned even when unset, unlike the off colour, which falls back to the
                    ' theme background.
                    .BackgroundColor = _BackgroundColorOn
                Else
                    .TextValue = _TextValueOff
                    If _ImageLocationOff > "" Then
                        .ImageLocation = FullImageLocationOff
                    Else
                        .Image = CType(FindResource("MicrophoneCross512Image"), ImageSource)
                    End If
                    If _BackgroundColorOff.HasValue Then
                        .BackgroundColor = _BackgroundColorOff
                    Else
                        .BackgroundColor = CType(FindResource("MainWindowTabBackgroundColor"), System.Windows.Media.Color?)
                    End If
                End If
            End With
        End Sub)
    End Sub
End Class
