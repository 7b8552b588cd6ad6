''' <summary>
''' What a library asks of the application that calls it: a progress display docked in the
''' application.
''' </summary>
Public Interface IAppCallback

    ''' <summary>
    ''' Default: one bar for the current action. Percentage: the bar with its percentage.
    ''' MultiLine: a line for each action.
    ''' </summary>
    Enum RequestProgressBarStyleEnum
        [Default]
        Percentage
        MultiLine
    End Enum

    ''' <summary>
    ''' Returns the progress the library reports its work to.
    ''' </summary>
    Function RequestDockedProgressBar(sender As Object, style As RequestProgressBarStyleEnum) As ProgressClass
    ''' <summary>
    ''' Shows the progress the library was given, once it has its actions.
    ''' </summary>
    Sub DisplayDockedProgressBar(sender As Object, progress As ProgressClass)
    Sub ReleaseDockedProgressBar(sender As Object, progress As ProgressClass)

End Interface
