''' <summary>
''' The settings kept in a Myriad database. Only declared so far, in the forms the utility's
''' (008) media actions call them: those actions are a later piece of work, and until then
''' each member throws NotImplementedException.
''' </summary>
Public Class DatabaseSettings

    Private ReadOnly _Database As MyriadDatabase

    Friend Sub New(database As MyriadDatabase)
        _Database = database
    End Sub

    Public Class MediaSettings
        Public ReadOnly Property MaxMediaId As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public ReadOnly Property Media As New MediaSettings

    Public Property Setting(name As String, defaultValue As String) As String
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

End Class
