Namespace Commands

    ''' <summary>
    ''' One command as the help lists it: "Area.Verb(Parameters)", what it does and notes.
    ''' </summary>
    Public Class CommandDetailsStructure
        Public Property Area As AreaEnum
        Public Property Verb As String = ""
        Public Property Description As String = ""
        ''' <summary>
        ''' The parameter names, comma separated; empty when the command takes none.
        ''' </summary>
        Public Property Parameters As String = ""
        Public Property Notes As String = ""

        ''' <summary>
        ''' The command as written in a script: "Area.Verb(Parameters)", or "Area.Verb" without
        ''' parameters.
        ''' </summary>
        Public ReadOnly Property Format As String
            Get
                Return If(Parameters > "", $"{Area}.{Verb}({Parameters})", $"{Area}.{Verb}")
            End Get
        End Property
    End Class

End Namespace
