Imports System.Windows.Controls
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' A layout's tile as a control: the IViewTile members its tiles share. Settings: the tile's
''' element of the layout (its name is the tile's type), read by SetXml and written by GetXml.
''' </summary>
Public Class TileControlBase
    Inherits UserControl
    Implements IViewTile

    ''' <summary>
    ''' Backing field for MetricsWatcher, created on its first read and then kept.
    ''' </summary>
    Private _MetricsWatcher As ViewWatcher

    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
    Public Property LayoutEditingActive As Boolean Implements IViewTile.LayoutEditingActive
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    ''' <summary>
    ''' Starts as an empty settings element, so GetXml and TileTitle work before SetXml is called;
    ''' SetXml replaces it.
    ''' </summary>
    Public Property Settings As New XElement("settings")

    Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Get
            ' Fixed at False here and not overridable.
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property TileTitle As String Implements IViewTile.TileTitle
        Get
            Return ReadXmlValue(Settings, "title", "")
        End Get
    End Property

    Public ReadOnly Property MetricsWatcher As ViewWatcher Implements IViewTile.MetricsWatcher
        Get
            ' The watcher is built on first use with this tile passed in.
            If _MetricsWatcher Is Nothing Then _MetricsWatcher = New ViewWatcher(Me)
            Return _MetricsWatcher
        End Get
    End Property

    Public Overridable Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
    End Sub

    Public Overridable Sub StartTile() Implements IViewTile.StartTile
    End Sub

    Public Overridable Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        ' Passes False for unloading, since the tile stays loaded and starts again straight away.
        StopTile(False)
        StartTile()
    End Sub

    Public Overridable Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IXMLStorable.SetXml
        ' Copies the element, so later changes to the caller's element don't reach Settings;
        ' Nothing resets it to an empty settings element.
        Settings = If(x Is Nothing, New XElement("settings"), New XElement(x))
        Return True
    End Function

    Public Overridable Function GetXml() As XElement Implements IXMLStorable.GetXml
        ' Returns a copy, so a caller that changes the result leaves Settings as it was.
        Return New XElement(Settings)
    End Function

End Class
