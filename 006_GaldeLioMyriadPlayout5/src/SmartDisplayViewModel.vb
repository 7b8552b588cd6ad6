' Holds the bindable settings of one smart display and moves them to and from a
' "smartDisplaySettings" XML element. The settings are a background colour, whether the display
' fills with an image or with text, and the text and image with their positions. SetXml records
' the layout base path first, then pushes each value through the property setters, so each real
' change raises PropertyChanged. Setting ImageLocation resolves it against that base path and
' loads Image. GetXml writes the current fields back under the same element names, and text and
' image each own a ComponentPosition that reads, writes and notifies for its own "position" child.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Public Class SmartDisplayViewModel : Implements INotifyPropertyChanged
    ''' <summary>
    ''' Folder that relative ImageLocation values are combined with in FullImageLocation; only
    ''' SetXml assigns it, so before the first SetXml call a relative path is combined with Nothing,
    ''' Path.Combine throws and FullImageLocation returns "".
    ''' </summary>
    Private _LayoutBasePath As String

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass the property name as a literal string, so renaming a property means changing
    ''' its string here too or bindings stop refreshing.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "XML Read/Write"

    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        ' The base path is stored before the Nothing check and before ImageLocation is assigned
        ' below, because the ImageLocation setter loads the image through FullImageLocation, which
        ' reads this field.
        _LayoutBasePath = layoutBasePath
        If x Is Nothing Then
            Return False
        End If

        Dim bkXE As XElement = x.Elements(XName.Get("backgroundColor", "")).FirstOrDefault
        ' A missing backgroundColor element clears the colour, while an unparsable one is reported
        ' and leaves the previous colour in place.
        If bkXE Is Nothing Then
            BackgroundColor = Nothing
        Else
            Try
                BackgroundColor = DirectCast(ColorConverter.ConvertFromString(bkXE.Value), Color?)
            Catch ex As Exception
                ReportError("reading the backgroundColor from the Layout file into the SmartDisplayView ", ex, False)
            End Try
        End If

        ' Image is passed as the fallback, matching the field's initial value.
        FillWith = ReadSettingFromXml(x, "fillWith", FillWithEnum.Image)

        Dim textXE As XElement = x.Elements(XName.Get("text", "")).FirstOrDefault
        ' With no text element only TextValue is cleared; font, size, rotation, alignment and
        ' TextPosition keep whatever they held before.
        If textXE Is Nothing Then
            TextValue = ""
        Else
            ' If there is no position child, ComponentPosition.SetXml receives Nothing, returns
            ' False and leaves the position unchanged.
            TextPosition.SetXml(textXE.Elements(XName.Get("position", "")).FirstOrDefault)
            TextFontSize = ReadSettingFromXml(textXE, "fontSize", 12)
            ' An unrecognised font family or weight string is swallowed here, so the current
            ' family or weight is kept.
            Try
                TextFontFamily = DirectCast((New FontFamilyConverter).ConvertFromString(ReadSettingFromXml(textXE, "fontFamily", "Segoe UI")), FontFamily)
            Catch ex As Exception
            End Try
            Try
                TextFontWeight = CType((New FontWeightConverter).ConvertFromString(ReadSettingFromXml(textXE, "fontWeight", "Normal")), FontWeight)
            Catch ex As Exception
            End Try
            TextRotationAngle = ReadSettingFromXml(textXE, "rotationAngle", 0.0)
            TextAlignment = ReadSettingFromXml(Of TextAlignment)(textXE, "textAlignment", TextAlignment.Center)
            TextValue = ReadSettingFromXml(textXE, "value", "")
        End If

        Dim imageXE As XElement = x.Elements(XName.Get("image", "")).FirstOrDefault
        If imageXE Is Nothing Then
            ImageLocation = ""
        Else
            ' The position is read before ImageLocation, whose setter starts the image load.
            ImagePosition.SetXml(imageXE.Elements(XName.Get("position", "")).FirstOrDefault)
            ImageLocation = ReadSettingFromXml(imageXE, "location", "")
            ' Checking for the element first makes a missing borderColor clear the colour to
            ' Nothing instead of taking whatever ReadSettingFromXml yields for its fallback.
            If imageXE.Elements(XName.Get("borderColor", "")).FirstOrDefault Is Nothing Then
                ImageBorderColor = Nothing
            Else
                ImageBorderColor = ReadSettingFromXml(Of Color)(imageXE, "borderColor", Nothing)
            End If
            Dim imageBkXE As XElement = imageXE.Elements(XName.Get("backgroundColor", "")).FirstOrDefault
            If imageBkXE Is Nothing Then
                ImageBackgroundColor = Nothing
            Else
                Try
                    ImageBackgroundColor = DirectCast(ColorConverter.ConvertFromString(imageBkXE.Value), Color?)
                Catch ex As Exception
                    ReportError("reading the backgroundColor for the Image from the Layout file into the SmartDisplayView ", ex, False)
                End Try
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Optional colours are omitted by passing Nothing to Add, which LINQ to XML ignores; the text
    ''' and image elements are always written, even when TextValue or ImageLocation is empty, so
    ''' reading the result back always takes the non-missing branches in SetXml.
    ''' </summary>
    Public Function GetXml() As XElement
        Dim sdsXE As XElement = New XElement(XName.Get("smartDisplaySettings", ""))

        sdsXE.Add(If(_BackgroundColor.HasValue, ToXElement(_BackgroundColor.Value, "backgroundColor"), Nothing))
        sdsXE.Add(ToXElement(_FillWith, "fillWith"))

        sdsXE.Add(
            New XElement(XName.Get("text", ""),
                         TextPosition.GetXml(),
                         ToXElementCData(_TextValue, "value"),
                         ToXElement(_TextFontSize, "fontSize"),
                         ToXElement(_TextFontFamily.Source, "fontFamily"),
                         ToXElement(_TextFontWeight.ToString, "fontWeight"),
                         ToXElement(TextRotationAngle, "rotationAngle"),
                         ToXElement(_TextAlignment, "textAlignment")))

        sdsXE.Add(
            New XElement(XName.Get("image", ""),
                         ImagePosition.GetXml(),
                         ToXElementCData(_ImageLocation, "location"),
                         If(_ImageBorderColor.HasValue, ToXElement(_ImageBorderColor.Value, "borderColor"), Nothing),
                         If(_ImageBackgroundColor.HasValue, ToXElement(_ImageBackgroundColor.Value, "backgroundColor"), Nothing)
                         ))

        Return sdsXE
    End Function

#End Region


#Region "Public Properites to bind to"

    ''' <summary>
    ''' Chooses which of the two components fills the display; Image is both the field default and
    ''' the fallback used when reading XML.
    ''' </summary>
    Public Enum FillWithEnum
        Image
        Text
    End Enum

    Private _BackgroundColor As Color?
    Public Property BackgroundColor As Color?
        Get
            Return _BackgroundColor
        End Get
        Set(value As Color?)
            ' Setters compare before storing so PropertyChanged fires only on a real change;
            ' Nullable Equals treats two Nothing values as equal, so clearing an already empty
            ' colour raises nothing.
            If Not _BackgroundColor.Equals(value) Then
                _BackgroundColor = value
                NotifyPropertyChanged("BackgroundColor")
            End If
        End Set
    End Property

    Private _FillWith As FillWithEnum = FillWithEnum.Image
    Public Property FillWith As FillWithEnum
        Get
            Return _FillWith
        End Get
        Set(value As FillWithEnum)
            If Not _FillWith.Equals(value) Then
                _FillWith = value
                NotifyPropertyChanged("FillWith")
            End If
        End Set

    End Property

    ''' <summary>
    ''' Placement of one component: the Dock edge it sits against, its alignments and a uniform
    ''' margin and padding. It raises its own PropertyChanged, so bindings on members such as
    ''' TextPosition.Margin are notified by this instance, not by the outer view model.
    ''' </summary>
    Public Class ComponentPosition : Implements INotifyPropertyChanged
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Overloads Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _VerticalAlignment As VerticalAlignment = VerticalAlignment.Center
        Public Property VerticalAlignment As VerticalAlignment
            Get
                Return _VerticalAlignment
            End Get
            Set(value As VerticalAlignment)
                If Not _VerticalAlignment.Equals(value) Then
                    _VerticalAlignment = value
                    NotifyPropertyChanged("VerticalAlignment")
                End If
            End Set
        End Property

        Private _HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Center
        Public Property HorizontalAlignment As HorizontalAlignment
            Get
                Return _HorizontalAlignment
            End Get
            Set(value As HorizontalAlignment)
                If Not _HorizontalAlignment.Equals(value) Then
                    _HorizontalAlignment = value
                    NotifyPropertyChanged("HorizontalAlignment")
                End If
            End Set
        End Property

        Private _Edge As Dock = Dock.Left
        Public Property Edge As Dock
            Get
                Return _Edge
            End Get
            Set(value As Dock)
                If Not _Edge.Equals(value) Then
                    _Edge = value
                    NotifyPropertyChanged("Edge")
                End If
            End Set

        End Property

        Private _Margin As Thickness
        Public Property Margin As Thickness
            Get
                Return _Margin
            End Get
            Set(value As Thickness)
                If Not _Margin.Equals(value) Then
                    _Margin = value
                    NotifyPropertyChanged("Margin")
                End If
            End Set

        End Property

        Private _Padding As Thickness
        Public Property Padding As Thickness
            Get
                Return _Padding
            End Get
            Set(value As Thickness)
                If Not _Padding.Equals(value) Then
                    _Padding = value
                    NotifyPropertyChanged("Padding")
                End If
            End Set

        End Property

#Region "XML Read/Write"

        Public Function SetXml(x As XElement) As Boolean
            If x Is Nothing Then
                Return False
            End If

            ' The fallbacks passed here match the field initialisers, so a position element with
            ' no children resets the placement to Left, Center, Center and zero thickness.
            Edge = ReadSettingFromXml(x, "edge", Dock.Left)
            Dim marginValue As Double = ReadSettingFromXml(x, "margin", 0.0)
            ' Reading builds a uniform Thickness from one number, matching GetXml, which saves
            ' only the Left side; for example Thickness(4, 8, 4, 8) is written as margin 4 and
            ' read back as Thickness(4).
            Me.Margin = New Thickness(marginValue)
            Dim paddingValue As Double = ReadSettingFromXml(x, "padding", 0.0)
            Me.Padding = New Thickness(paddingValue)

            VerticalAlignment = ReadSettingFromXml(Of VerticalAlignment)(x, "verticalAlignment", VerticalAlignment.Center)
            HorizontalAlignment = ReadSettingFromXml(Of HorizontalAlignment)(x, "horizontalAlignment", HorizontalAlignment.Center)

            Return True
        End Function

        Public Function GetXml() As XElement
            Dim posXE As XElement = New XElement(XName.Get("position", ""))

            posXE.Add(ToXElement(_Edge, "edge"))
            posXE.Add(ToXElement(_Margin.Left, "margin"))
            posXE.Add(ToXElement(_Padding.Left, "padding"))

            posXE.Add(ToXElement(_VerticalAlignment, "verticalAlignment"))
            posXE.Add(ToXElement(_HorizontalAlignment, "horizontalAlignment"))

            Return posXE

        End Function

#End Region
    End Class

    ''' <summary>
    ''' Each position object is created once and never replaced; SetXml updates it in place, so
    ''' bindings made against these instances stay attached.
    ''' </summary>
    Private _TextPosition As New ComponentPosition
    Public ReadOnly Property TextPosition As ComponentPosition
        Get
            Return _TextPosition
        End Get
    End Property

    Private _TextValue As String
    Public Property TextValue As String
        Get
            Return _TextValue
        End Get
        Set(value As String)
            ' A Nothing current value always counts as a change, so the first assignment notifies
            ' even when it is Nothing; after that String.Equals compares ordinally and
            ' case-sensitively.
            If _TextValue Is Nothing OrElse Not _TextValue.Equals(value) Then
                _TextValue = value

                NotifyPropertyChanged("TextValue")
            End If
        End Set
    End Property

    Private _TextFontSize As Double = 12
    Public Property TextFontSize As Double
        Get
            Return _TextFontSize
        End Get
        Set(value As Double)
            If Not _TextFontSize.Equals(value) Then
                _TextFontSize = value

                NotifyPropertyChanged("TextFontSize")
            End If
        End Set
    End Property

    Private _TextFontFamily As New FontFamily("Segoe UI")
    Public Property TextFontFamily As FontFamily
        Get
            Return _TextFontFamily
        End Get
        Set(value As FontFamily)
            If _TextFontFamily Is Nothing OrElse Not _TextFontFamily.Equals(value) Then
                _TextFontFamily = value

                NotifyPropertyChanged("TextFontFamily")
            End If
        End Set
    End Property

    Private _TextFontWeight As FontWeight = FontWeights.Normal
    Public Property TextFontWeight As FontWeight
        Get
            Return _TextFontWeight
        End Get
        Set(value As FontWeight)
            If Not _TextFontWeight.Equals(value) Then
                _TextFontWeight = value

                NotifyPropertyChanged("TextFontWeight")
            End If
        End Set
    End Property

    Private _TextAlignment As TextAlignment = TextAlignment.Center
    Public Property TextAlignment As TextAlignment
        Get
            Return _TextAlignment
        End Get
        Set(value As TextAlignment)
            If Not _TextAlignment.Equals(value) Then
                _TextAlignment = value

                NotifyPropertyChanged("TextAlignment")
            End If
        End Set
    End Property

    Private _TextRotationAngle As Double = 0.0
    Public Property TextRotationAngle As Double
        Get
            Return _TextRotationAngle
        End Get
        Set(value As Double)
            If Not _TextRotationAngle.Equals(value) Then
                _TextRotationAngle = value

                NotifyPropertyChanged("TextRotationAngle")
            End If
        End Set
    End Property

    Private _ImagePosition As New ComponentPosition
    Public ReadOnly Property ImagePosition As ComponentPosition
        Get
            Return _ImagePosition
        End Get
    End Property

    Private _ImageLocation As String
    Public Property ImageLocation As String
        Get
            Return _ImageLocation
        End Get
        Set(value As String)
            ' On a change Image is updated before ImageLocation's own notification, so a handler
            ' reacting to ImageLocation already sees the new Image or Nothing.
            If _ImageLocation Is Nothing OrElse Not _ImageLocation.Equals(value) Then
                _ImageLocation = value

                ' VB string comparison treats Nothing as "", so both Nothing and "" skip loading
                ' and clear Image; a whitespace-only path is still passed on, and
                ' FullImageLocation turns it into "".
                If _ImageLocation > "" Then
                    ' If the conversion throws, the error is logged and Image is cleared,
                    ' while ImageLocation still changes and notifies.
                    Try
                        Dim iconConvert As New UriToCachedBitmapImageConverter
                        Dim bmpImage As Object = iconConvert.Convert(FullImageLocation, Nothing, Nothing, System.Globalization.CultureInfo.CurrentCulture)
                        ' The result is cast to BitmapImage; an ImageSource of another type makes
                        ' DirectCast throw, which the Catch turns into a cleared Image and a
                        ' reported error.
                        If TypeOf bmpImage Is ImageSource Then
                            Image = DirectCast(bmpImage, BitmapImage)
                        Else
                            Image = Nothing
                        End If

                    Catch ex As Exception
                        Image = Nothing
                        ReportError("loading the image for the SmartDisplayView ", ex, True)
                    End Try
                Else
                    Image = Nothing
                End If

                NotifyPropertyChanged("ImageLocation")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rooted paths are returned unchanged and relative ones are joined to the layout base path,
    ''' e.g. base "Layouts\Main" with location "pics\a.png" gives "Layouts\Main\pics\a.png"; any
    ''' exception from the path methods, such as from a Nothing base path, yields "".
    ''' </summary>
    Public ReadOnly Property FullImageLocation As String
        Get
            If String.IsNullOrWhiteSpace(_ImageLocation) Then
                Return ""
            End If

            Try
                If Path.IsPathRooted(_ImageLocation) Then
                    Return _ImageLocation
                End If
                Return Path.Combine(_LayoutBasePath, _ImageLocation)
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property

    Private _Image As ImageSource
    Public Property Image As ImageSource
        Get
            Return _Image
        End Get
        Set(value As ImageSource)
            ' As with TextValue, a Nothing current image always counts as a change; for a non-null
            ' image the comparison uses that object's Equals.
            If _Image Is Nothing OrElse Not _Image.Equals(value) Then
                _Image = value

                NotifyPropertyChanged("Image")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when an image is loaded or when a location is set even though loading failed; Or
    ''' evaluates both sides, and no PropertyChanged is ever raised under this name, so bindings are
    ''' not told when it changes.
    ''' </summary>
    Public ReadOnly Property HasImage As Boolean
        Get
            Return Image IsNot Nothing Or _ImageLocation > ""
        End Get
    End Property

    Private _ImageBorderColor As Color?
    Public Property ImageBorderColor As Color?
        Get
            Return _ImageBorderColor
        End Get
        Set(value As Color?)
            ' This guard notifies whenever the current colour is Nothing, even when Nothing is
            ' assigned again, unlike BackgroundColor; once a colour is set, a different colour or
            ' Nothing counts as a change.
            If Not _ImageBorderColor.HasValue OrElse Not _ImageBorderColor.Equals(value) Then
                _ImageBorderColor = value

                NotifyPropertyChanged("ImageBorderColor")
            End If
        End Set
    End Property
    Private _ImageBackgroundColor As Color?
    Public Property ImageBackgroundColor As Color?
        Get
            Return _ImageBackgroundColor
        End Get
        Set(value As Color?)
            ' Here the guard tests the new value instead, so assigning Nothing always stores and
            ' notifies, and SetXml raises ImageBackgroundColor each time it clears the image
            ' background.
            If Not value.HasValue OrElse Not _ImageBackgroundColor.Equals(value) Then
                _ImageBackgroundColor = value

                NotifyPropertyChanged("ImageBackgroundColor")
            End If
        End Set
    End Property


#End Region

End Class
