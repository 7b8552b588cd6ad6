Imports System.Reflection

Namespace Hardware

    ''' <summary>
    ''' What a line does (a control, read from an input line) or shows (a status, set on an output
    ''' line). Its settings are its own read-write properties; Xml keeps them as attributes of an
    ''' element named after its type, as in &lt;Player Action="PlayStop" PlayerIndex="2" /&gt;.
    ''' </summary>
    Public MustInherit Class LineAssignmentBase

        Public MustOverride ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum

        ''' <summary>
        ''' Whether the line going off acts too: the playout acts on a line going on, and on its
        ''' going off only then.
        ''' </summary>
        Public Overridable ReadOnly Property HasClearAction As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The settings. Set, it takes the settings' &lt;assignment&gt; element or the element inside
        ''' it, and the attributes that name properties of this type.
        ''' </summary>
        Public Property Xml As XElement
            Get
                Return New XElement(AssignmentType.ToString(), From p In SettingProperties() Select New XAttribute(p.Name, If(p.GetValue(Me), "")))
            End Get
            Set(value As XElement)
                Dim element As XElement = If(value?.Name.LocalName = "assignment", value.Elements().FirstOrDefault(), value)
                If element Is Nothing Then Exit Property
                For Each p In SettingProperties()
                    Dim attribute As XAttribute = element.Attribute(p.Name)
                    If attribute Is Nothing Then Continue For
                    p.SetValue(Me, If(p.PropertyType.IsEnum, [Enum].Parse(p.PropertyType, attribute.Value, True),
                                      Convert.ChangeType(attribute.Value, p.PropertyType, Globalization.CultureInfo.InvariantCulture)))
                Next
            End Set
        End Property

        Private Function SettingProperties() As IEnumerable(Of PropertyInfo)
            Return Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Where(Function(p) p.CanWrite)
        End Function

        Public Overrides Function ToString() As String
            Return Xml.ToString(SaveOptions.DisableFormatting)
        End Function

    End Class

End Namespace
