Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5

Namespace Layouts

	''' <summary>
	''' A layout file: its screens (one per main window), each a grid of containers holding tiles.
	''' The file is XML: layout (version, header, suggestedAspectRatio) > screen (rows, columns) >
	''' container (type, row, rowSpan, column, columnSpan) > tile (type, header, ribbonIsMinimised),
	''' whose first child element is the tile's settings.
	''' </summary>
	Public Class Layout

		Public Property Version As Single
		Public Property Header As String = ""
		Public Property SuggestedAspectRatio As PlayoutCoreShared.ScreenAspectRatioEnum = PlayoutCoreShared.ScreenAspectRatioEnum.Unknown
		Public Property Filename As String = ""
		Public ReadOnly Property Screens As New List(Of LayoutScreen)

		Public Class LayoutScreen
			Public Property View As Panel
			Public Property TotalRows As Integer = 1
			Public Property TotalColumns As Integer = 1
			Public ReadOnly Property Containers As New List(Of Container)

			Public Class Container
				Public Enum ContainerTypeEnum
					Content = 0
					TabControl
				End Enum
				Public Property Type As ContainerTypeEnum
				Public Property View As FrameworkElement
				Public Property Position As New GridPosition
				Public ReadOnly Property Tiles As New List(Of Tile)

				Public Class GridPosition
					Public Property Row As Integer
					Public Property RowSpan As Integer = 1
					Public Property Column As Integer
					Public Property ColumnSpan As Integer = 1
				End Class

				Public Class Tile
					''' <summary>
					''' The view's type name (ClockView ...).
					''' </summary>
					Public Property Type As String = ""
					Public Property Header As String = ""
					Public Property TileSettings As XElement
					Public Property RibbonIsMinimised As Boolean
					Public Property ViewHolder As ContentControl
					Public Property View As IViewTile
				End Class
			End Class
		End Class

		Public ReadOnly Property AllTiles As List(Of LayoutScreen.Container.Tile)
			Get
				Return Screens.SelectMany(Function(s) s.Containers).SelectMany(Function(c) c.Tiles).ToList
			End Get
		End Property

		''' <summary>
		''' The tiles whose view is a T, and those without a view yet whose Type names T.
		''' </summary>
		Public Function AllTilesOfViewType(Of T)() As List(Of LayoutScreen.Container.Tile)
			Return AllTiles.Where(Function(tile) TypeOf tile.View Is T OrElse (tile.View Is Nothing AndAlso tile.Type = GetType(T).Name)).ToList
		End Function

		''' <summary>
		''' Reads the file; with headerOnly only its version, header and aspect ratio (no screens).
		''' False when the file can't be read or is no layout (reported unless silentMode); a layout
		''' of too low a version still loads (its callers check Version).
		''' </summary>
		Public Function LoadFromFile(file As String, headerOnly As Boolean, silentMode As Boolean) As Boolean
			Try
				Dim root As XElement = XDocument.Load(file).Root
				If root.Name <> "layout" OrElse root.Attribute("version") Is Nothing Then Throw New FormatException("The file is not a layout.")
				Version = Single.Parse(root.Attribute("version").Value, CultureInfo.InvariantCulture)
				Header = If(root.Attribute("header")?.Value, "")
				SuggestedAspectRatio = ReadEnum(root, "suggestedAspectRatio", PlayoutCoreShared.ScreenAspectRatioEnum.Unknown)
				Filename = file
				Screens.Clear()
				If headerOnly Then Return True
				For Each sx In root.Elements("screen")
					Dim s As New LayoutScreen With {.TotalRows = ReadInt(sx, "rows", 1), .TotalColumns = ReadInt(sx, "columns", 1)}
					For Each cx In sx.Elements("container")
						Dim c As New LayoutScreen.Container With {.Type = ReadEnum(cx, "type", LayoutScreen.Container.ContainerTypeEnum.Content)}
						c.Position = New LayoutScreen.Container.GridPosition With {.Row = ReadInt(cx, "row", 0), .RowSpan = ReadInt(cx, "rowSpan", 1), .Column = ReadInt(cx, "column", 0), .ColumnSpan = ReadInt(cx, "columnSpan", 1)}
						For Each tx In cx.Elements("tile")
							c.Tiles.Add(New LayoutScreen.Container.Tile With {.Type = If(tx.Attribute("type")?.Value, ""), .Header = If(tx.Attribute("header")?.Value, ""),
								.RibbonIsMinimised = (tx.Attribute("ribbonIsMinimised")?.Value = "true"), .TileSettings = tx.Elements.FirstOrDefault})
						Next
						s.Containers.Add(c)
					Next
					Screens.Add(s)
				Next
				Return True
			Catch ex As Exception
				ReportError(String.Format("reading the Layout file '{0}'", file), ex, silentMode)
				Return False
			End Try
		End Function

		Private Shared Function ReadInt(x As XElement, name As String, defaultValue As Integer) As Integer
			Dim a = x.Attribute(name)
			Return If(a Is Nothing, defaultValue, Integer.Parse(a.Value, CultureInfo.InvariantCulture))
		End Function

		Private Shared Function ReadEnum(Of T As Structure)(x As XElement, name As String, defaultValue As T) As T
			Dim a = x.Attribute(name)
			Return If(a Is Nothing, defaultValue, DirectCast([Enum].Parse(GetType(T), a.Value), T))
		End Function

		Private Shared ReadOnly _Metrics As New Metrics

		''' <summary>
		''' Records the layout (its header, screens and tiles of each type) in the metrics as eventName.
		''' </summary>
		Public Sub SendMetricsStatistics(eventName As String, properties As Dictionary(Of String, String))
			Dim props = If(properties Is Nothing, New Dictionary(Of String, String), New Dictionary(Of String, String)(properties))
			props("header") = Header
			Dim values As New Dictionary(Of String, Double) From {{"screens", Screens.Count}, {"tiles", AllTiles.Count}}
			For Each g In AllTiles.GroupBy(Function(t) t.Type) : values("tiles." & g.Key) = g.Count : Next
			_Metrics.TrackEvent(eventName, props, values)
		End Sub

	End Class

	''' <summary>
	''' A layout file found in a layouts folder, as listed for selection.
	''' </summary>
	Public Class LayoutInfo
		Public Enum LayoutTypeEnum
			Local = 0
		End Enum
		Public Property Header As String = ""
		Public Property Filename As String = ""
		Public Property LayoutType As LayoutTypeEnum
		Public Property SuggestedAspectRatio As PlayoutCoreShared.ScreenAspectRatioEnum

		Public Overrides Function ToString() As String
			Return String.Format("{0} ({1}, {2})", Header, Filename, LayoutType)
		End Function
	End Class

End Namespace
