Namespace Commands

    ''' <summary>
    ''' What running a command gave: its result, a message for the user and the value it returns
    ''' (put in place of an inline "[Area.Verb(...)]" section). The command ports send it back as
    ''' JSON.
    ''' </summary>
    Public Class PerformResult

        ''' <summary>
        ''' A script goes on after a line only when its result is Ok, so the names the handlers give
        ''' for a success have Ok's value; likewise the names for a plain failure have Failed's
        ''' value (which IgnoreFails lets a script pass) and ReturnedExit has Exit's. Every other
        ''' name has a value of its own, and ends a script.
        ''' </summary>
        Public Enum ResultEnum
            Ok = 0
            Success = Ok
            Successful = Ok
            Accepted = Ok
            CommandCompleted = Ok
            CompleteSuccess = Ok
            ReturnedSuccess = Ok
            Failed = 1
            Failure = Failed
            Err = Failed
            [Error] = Failed
            GenericFail = Failed
            CompleteFailure = Failed
            UnknownFail = Failed
            UnknownFailure = Failed
            [Exit] = 2
            ReturnedExit = [Exit]
            EngineError = 3
            SuccessfulNoPlayer = 4
            InvalidIf = 5
            CommandEmpty = 6
            CommandNotFound = 7
            CommandAlreadyRunning = 8
            CommandFormatIsWrong = 9
            CommandOrVerbNotSpecified = 10
            CommandParametersNotSpecified = 11
            Command_does_not_have_a_valid_verb = 12
            Command_must_have_parameters = 13
            UnknownCommand = 14
            InvalidCommand = 15
            NoVerb = 16
            UnknownVerb = 17
            InvalidVerb = 18
            BadVerb = 19
            FailedMissingVerb = 20
            FailedInvalidVerb = 21
            ReturnedVerbFail = 22
            ReturnedFail = 23
            invalid_verb_string_for_command_area_1 = 24
            SubsystemNotSpecified = 25
            SubsystemSpecifiedVerbNotUnderstood = 26
            NoParameters = 27
            ParametersRequired = 28
            FailNoParameters = 29
            TooFewParameters = 30
            MissingParameter = 31
            MissingParameters = 32
            MandatoryParameterMissing = 33
            FailedMissingParameters = 34
            ReturnedParameterFail = 35
            InvalidParameter = 36
            InvalidParameters = 37
            FailedInvalidParameters = 38
            InvalidObjectId = 39
            InvalidMethod = 40
            InvalidStationId = 41
            specified_playerIndex_not_in_range = 42
            NoTarget = 43
            NotOpen = 44
            MyriadStationControllerException = 45
        End Enum

        Public Sub New(macroPerformResultResult As ResultEnum, Optional macroPerformResultMessage As String = "", Optional macroPerformResultValue As Object = Nothing)
            _Result = macroPerformResultResult
            _Message = macroPerformResultMessage
            _ReturnValue = macroPerformResultValue
        End Sub

        Private _Result As ResultEnum
        Public Property Result As ResultEnum
            Get
                Return _Result
            End Get
            Set(value As ResultEnum)
                _Result = value
            End Set
        End Property

        Private _Message As String
        Public ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

        Private _ReturnValue As Object
        Public ReadOnly Property ReturnValue As Object
            Get
                Return _ReturnValue
            End Get
        End Property

        ''' <summary>
        ''' The script that gave this result, as it was sent.
        ''' </summary>
        Public Property CommandText As String = ""

        Public Overrides Function ToString() As String
            Return If(_Message > "", $"{_Result}: {_Message}", _Result.ToString())
        End Function

    End Class

End Namespace
