Imports System.ComponentModel
Imports System.Windows.Markup
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Extensions
Imports System.Windows.Controls

''' <summary>
''' Tile that hosts a SmartDisplayPanel bound to ViewModel; the view model produces and reads the
''' tile's saved settings.
''' </summary>
Public Class SmartDisplayView
    Implements INotifyPropertyChanged
    Implements IViewTile

#Region "Variables"


#End Region

#Region "Properties"

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser

    Private _HasRibbon As Boolean = False

    ''' <summary>
    ''' Gets if this view has a ribbon control
    ''' </summary>
    ''' <remarks>Read only</remarks>
    ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            ' indicate if this view has a ribbon control
            Return _HasRibbon
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets if the associated ribbon is minimised or not
    ''' </summary>
    ''' <remarks>Not valid if HasRibbon is false</remarks>
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised

    ''' <summary>
    ''' Gets if layout editing is active
    ''' </summary>
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive


    Private _TileTitle As String = "SmartDisplay"
    ''' <summary>
    ''' Returns a string representing the title of this tile.
    ''' </summary>
    Public ReadOnly Overridable Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return _TileTitle
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets a SharedSettings object
    ''' </summary>
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings

    Private _MetricsWatcher As New ViewWatcher(Me)
    ''' <summary>
    ''' Gets an object that watches for the opening and closing of this view
    ''' </summary>
    ''' <remarks>Read only</remarks>
    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            Return _MetricsWatcher
        End Get
    End Property

#End Region

#Region "Functions/Methods"

    ''' <summary>
    ''' Processes the user logging out
    ''' </summary>
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
    End Sub


    ''' <summary>
    ''' Starts the tile
    ''' </summary>
    Public Sub StartTile() Implements GaldeLio.MyriadDatabaseCore5.IViewTile.StartTile
    End Sub

    ''' <summary>
    ''' Restarts the tile in the event of a connection loss
    ''' </summary>
    Public Sub RestartTile() Implements GaldeLio.MyriadDatabaseCore5.IViewTile.RestartTile
    End Sub

    ''' <summary>
    ''' Stops the tile
    ''' </summary>
    ''' <param name="unloading">True if application is unloading, otherwise false</param>
    Public Sub StopTile(unloading As Boolean) Implements GaldeLio.MyriadDatabaseCore5.IViewTile.StopTile
    End Sub


    ''' <summary>
    ''' Parses x to acquire settings and restore the control to the settings
    ''' </summary>
    ''' <param name="x">XElement containing settings</param>
    ''' <returns>True if successful, otherwise false</returns>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements GaldeLio.MyriadDatabaseCore5.IViewTile.SetXml
        ' Settings parsing is left entirely to the view model, and layoutBasePath is passed on
        ' unchanged.
        Return ViewModel.SetXml(x, layoutBasePath)
    End Function

    ''' <summary>
    ''' Returns the xml for generating an identical copy of the current state of this control
    ''' </summary>
    ''' <returns>An XElement containing the settings needed recreate an identical state of this control.</returns>
    Public Function GetXml() As XElement Implements GaldeLio.MyriadDatabaseCore5.IViewTile.GetXml
        ' The view model's output is wrapped in the tile's own root, so saved layouts hold a
        ' smartDisplaySettings element.
        Dim settingsXElement As New XElement("smartDisplaySettings")

        ' Only the elements below the view model's root are copied; that root's name and
        ' attributes are not kept.
        settingsXElement.Add(_ViewModel.GetXml.Elements)

        Return settingsXElement
    End Function

#Region "Methods - GetTileData"


#End Region

#Region "Methods - Ribbon"


#End Region

#End Region

#Region "Controls"

    Public Sub New()
        InitializeComponent()
        ' This runs after InitializeComponent, so the panel's ElementName binding, created while
        ' ViewModel was Nothing, is updated by the PropertyChanged raised here.
        ViewModel = New SmartDisplayViewModel()
    End Sub

    Public Property ViewModel As SmartDisplayViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As SmartDisplayViewModel)
            ' Notifies only on a real change; the first assignment always notifies because the
            ' field starts as Nothing.
            If (_ViewModel Is Nothing) OrElse (Not _ViewModel.Equals(value)) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property
    Dim _ViewModel As SmartDisplayViewModel

    Private Sub Me_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ___DortaNex.EnterMethod()
        ' WPF formats bound numbers and dates as en-US unless Language is set, so this applies the
        ' thread's culture.
        Language = XmlLanguage.GetLanguage(Threading.Thread.CurrentThread.CurrentCulture.Name)
        ___DortaNex.ExitMethod()
    End Sub

#End Region

End Class
