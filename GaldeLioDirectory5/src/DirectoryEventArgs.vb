''' <summary>
''' The contact a user management window asks to open (Nothing for a new one).
''' </summary>
Public Class DirectoryEventArgs
    Inherits EventArgs

    Public Sub New(contact As Contact)
        Me.Contact = contact
    End Sub

    Public ReadOnly Property Contact As Contact

End Class
