Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Commands

    ''' <summary>
    ''' Runs command scripts, each in an executioner of its own. The program's processor makes the
    ''' executioners and feeds it from its command ports; the Async forms wait for the script's
    ''' result.
    ''' </summary>
    Public MustInherit Class ProcessorBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Where a script came from: an inline section or an #if condition of another script,
        ''' the log, a command port, or the media item list.
        ''' </summary>
        Public Enum CommandSourceEnum
            Inline = 0
            Parser = 1
            Log = 2
            TCPPort = 3
            COMPort = 4
            SerialPort = 5
            MediaItemManagerSelectedList = 6
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Starts the script and returns its executioner at once, or Nothing when it can't start.
        ''' </summary>
        Public MustOverride Function PerformCommand(commandText As String, commandCaption As String, source As CommandSourceEnum, sourceReference As Integer) As ExecutionerBase

        ''' <summary>
        ''' Starts the media item's command text as a script, as PerformCommand.
        ''' </summary>
        Public MustOverride Function PerformMediaItemCommand(item As MediaItem, Optional source As CommandSourceEnum = CommandSourceEnum.Inline, Optional sourceReference As Integer = 0) As ExecutionerBase

        ''' <summary>
        ''' Runs the script to its end and gives its result (Failure when it could not start).
        ''' </summary>
        Public Overridable Async Function PerformCommandAsync(commandText As String, Optional commandCaption As String = "", Optional source As CommandSourceEnum = CommandSourceEnum.Inline, Optional sourceReference As Integer = 0) As Task(Of PerformResult)
            Return Await WaitForResultAsync(PerformCommand(commandText, commandCaption, source, sourceReference))
        End Function

        ''' <summary>
        ''' Runs the media item's command text to its end and gives its result.
        ''' </summary>
        Public Overridable Async Function PerformMediaItemCommandAsync(item As MediaItem, Optional source As CommandSourceEnum = CommandSourceEnum.Inline, Optional sourceReference As Integer = 0) As Task(Of PerformResult)
            Return Await WaitForResultAsync(PerformMediaItemCommand(item, source, sourceReference))
        End Function

        Private Shared Async Function WaitForResultAsync(executioner As ExecutionerBase) As Task(Of PerformResult)
            If executioner Is Nothing Then Return New PerformResult(PerformResult.ResultEnum.Failure)
            Do Until executioner.Status = ExecutionerBase.StatusEnum.Completed
                Await Task.Delay(10)
            Loop
            Return executioner.Result
        End Function

    End Class

End Namespace
