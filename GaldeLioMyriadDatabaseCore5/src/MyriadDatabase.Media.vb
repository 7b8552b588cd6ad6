''' <summary>
''' The database's user, and the history of what is done to its media.
''' </summary>
Partial Public Class MyriadDatabase

    ''' <summary>
    ''' The user logged in, who does what the database is asked to do; Nothing for nobody.
    ''' </summary>
    Public Property CurrentUser As MyriadUser

    Friend Sub OnLogAction(logItem As EventItem)
        RaiseEvent LogActionEvent(Me, logItem)
    End Sub

End Class
