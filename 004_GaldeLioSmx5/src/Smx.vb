Option Strict Off
Option Explicit On
Option Infer Off

Imports GaldeLio.Smx5.MediaFoundation
Imports System.Runtime.InteropServices

Imports System

''' <summary>
''' Process-wide settings and lifetime for the library; every member is Shared. InitialiseLibrary
''' must run before consumer methods are used, and registry overrides are applied at that point.
''' </summary>
Public Class Smx

#Region "SMX5 API Result Codes"

    Public Class Errors

        Private Const SMX5_E_BASE As Integer = 1000

        ''' <summary>
        ''' Success is 1000 rather than zero, so these codes cannot be tested against zero as
        ''' HRESULTs are. InitialiseLibrary and TerminateLibrary return HRESULTs, not these codes.
        ''' </summary>
        Public Const SMX5_OK As Integer = SMX5_E_BASE + &H0    '1000

        Public Const SMX5_E_NOT_UNLOCKED As Integer = SMX5_E_BASE + &H1   '1001
        Public Const SMX5_E_INVALID_IN_SAFEMODE As Integer = SMX5_E_BASE + &H2  '1002
        Public Const SMX5_E_UNEXPECTED As Integer = SMX5_E_BASE + &H3   '1003
        Public Const SMX5_E_MF_E_BAD_STARTUP_VERSION As Integer = SMX5_E_BASE + &H4    '1004
        Public Const SMX5_E_INVALID_KEY As Integer = SMX5_E_BASE + &H5   '1005
        Public Const SMX5_E_INVALID_PATH As Integer = SMX5_E_BASE + &H6 '1006
        Public Const SMX5_E_NO_MORE_PLAYERS As Integer = SMX5_E_BASE + &H7   '1007
        Public Const SMX5_E_INVALID_PLAYER As Integer = SMX5_E_BASE + &H8   '1008
        Public Const SMX5_E_PLAYER_NOT_INITIALISED As Integer = SMX5_E_BASE + &H9   '1009
        Public Const SMX5_E_ALREADY_INITIALISED As Integer = SMX5_E_BASE + &HA   '1010
        Public Const SMX5_E_INVALID_STATE As Integer = SMX5_E_BASE + &HB    '1011
        Public Const SMX5_E_PLAYER_TERMINATED As Integer = SMX5_E_BASE + &HC    '1012
        Public Const SMX5_E_PLAYER_CLOSED As Integer = SMX5_E_BASE + &HD   '1013
        Public Const SMX5_E_PLAYER_CUED As Integer = SMX5_E_BASE + &HE  '1014
        Public Const SMX5_E_PLAYER_STOPPED As Integer = SMX5_E_BASE + &HF   '1015
        Public Const SMX5_E_PLAYER_PAUSED As Integer = SMX5_E_BASE + &H10   '1016
        Public Const SMX5_E_LIBRARY_NOT_INITIALISED As Integer = SMX5_E_BASE + &H11   '1017
        Public Const SMX5_E_NO_DEVICES As Integer = SMX5_E_BASE + &H12  '1018
        Public Const SMX5_E_INVALID_DEVICE As Integer = SMX5_E_BASE + &H13  '1019
        Public Const SMX5_E_DEVICE_STATE_INVALID As Integer = SMX5_E_BASE + &H14    '1020
        ''' <summary>
        ''' No constant uses 1021 (offset &amp;H15).
        ''' </summary>
        Public Const SMX5_E_CHANNELS_NOT_AVAILABLE As Integer = SMX5_E_BASE + &H16 '1022
        Public Const SMX5_E_HARDWARE_FORMAT As Integer = SMX5_E_BASE + &H17    '1023
        Public Const SMX5_E_UNSUPPORTED_ARRAY_FORMAT As Integer = SMX5_E_BASE + &H18    '1024
        Public Const SMX5_E_NO_DATA As Integer = SMX5_E_BASE + &H19 '1025
        Public Const SMX5_E_BUFFER_TOO_SMALL As Integer = SMX5_E_BASE + &H1A '1026
        Public Const SMX5_E_TOO_MANY_LOOPS As Integer = SMX5_E_BASE + &H1B  '1027
        Public Const SMX5_E_LOOP_DURATION_TOO_SMALL As Integer = SMX5_E_BASE + &H1C  '1028
        Public Const SMX5_E_LOOP_DURATION_TOO_LONG As Integer = SMX5_E_BASE + &H1D  '1029
        Public Const SMX5_E_LOOP_INVALID_CONTEXT As Integer = SMX5_E_BASE + &H1E    '1030
        Public Const SMX5_E_LOOP_OVERLAP_NOT_ALLOWED As Integer = SMX5_E_BASE + &H1F    '1031
        Public Const SMX5_E_LOOP_PARAM_OUT_OF_BOUNDS As Integer = SMX5_E_BASE + &H20    '1032
        Public Const SMX5_E_BAD_POSITION As Integer = SMX5_E_BASE + &H21  '1033
        Public Const SMX5_E_INVALID_SOURCE_TYPE As Integer = SMX5_E_BASE + &H22 '1034
        Public Const SMX5_E_NOT_IN_LOOP As Integer = SMX5_E_BASE + &H23    '1035
        Public Const SMX5_E_NOT_SEEKABLE As Integer = SMX5_E_BASE + &H24    '1036
        Public Const SMX5_E_NOT_PAUSEABLE As Integer = SMX5_E_BASE + &H25    '1037
        Public Const SMX5_E_LOOP_ALREADY_ENABLED As Integer = SMX5_E_BASE + &H26    '1038
        Public Const SMX5_E_LOOP_ALREADY_DISABLED As Integer = SMX5_E_BASE + &H27   '1039
        Public Const SMX5_E_EXIT_LOOP_TOO_LATE As Integer = SMX5_E_BASE + &H28   '1040
        Public Const SMX5_E_LOOP_TOO_FEW_ITERATIONS As Integer = SMX5_E_BASE + &H29 '1041
        Public Const SMX5_E_LOOP_TOO_MANY_ITERATIONS As Integer = SMX5_E_BASE + &H2A    '1042
        ''' <summary>
        ''' 258 sits outside the 1000-based range and equals the Win32 WAIT_TIMEOUT value.
        ''' </summary>
        Public Const SMX5_E_TIMEOUT As Integer = 258    '258

    End Class

#End Region

    Friend Const EventLogId As Integer = 350

    Public Shared Property EnableEventLogging As Boolean = False

    ''' <summary>
    ''' The date and time for the last logged event - used by the Suppress class
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Property LastLoggedEventTime As DateTime

    Friend Shared Property MMDeviceEnumerator As IMMDeviceEnumerator

    Public Const MinLoopRepeats As UInteger = 1
    Public Const MaxPlayers As UInteger = 64
    Public Const MaxDevices As UInteger = 200

    ''' <summary>
    ''' This is the upper bound paired with MinLoopRepeats (1). Unlike that constant, it can be
    ''' overridden from the registry.
    ''' </summary>
    Public Shared Property MaxLoopRepeats As UInteger = 1000000

    Public Enum DeviceTypeEnum
        Render
        Capture
    End Enum

#Region "Events for Consumers"

    Public Delegate Sub OnBufferingEndedEventHandler(sender As Object, e As SmxBufferingEndedEventArgs)
    Public Delegate Sub OnBufferingStartedEventHandler(sender As Object, e As SmxBufferingStartedEventArgs)
    Public Delegate Sub OnConnectEndedEventHandler(sender As Object, e As SmxConnectEndedEventArgs)
    Public Delegate Sub OnConnectStartedEventHandler(sender As Object, e As SmxConnectStartedEventArgs)
    Public Delegate Sub OnLoopEndedEventHandler(sender As Object, e As SmxLoopEndedEventArgs)
    Public Delegate Sub OnLoopStartedEventHandler(sender As Object, e As SmxLoopStartedEventArgs)
    Public Delegate Sub OnMetadataChangedEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub OnPlayerAudioEndReachedEventHandler(sender As Object, e As SmxPlayerAudioEndReachedEventArgs)
    Public Delegate Sub OnPlayerClosedEventHandler(sender As Object, e As SmxPlayerClosedEventArgs)
    Public Delegate Sub OnPlayerCuedEventHandler(sender As Object, e As SmxPlayerCuedEventArgs)
    Public Delegate Sub OnPlayerOpenedEventHandler(sender As Object, e As SmxPlayerOpenedEventArgs)
    Public Delegate Sub OnPlayerPausedEventHandler(sender As Object, e As SmxPlayerPausedEventArgs)
    Public Delegate Sub OnPlayerSeekedEventHandler(sender As Object, e As SmxPlayerSeekedEventArgs)
    Public Delegate Sub OnPlayerStartedEventHandler(sender As Object, e As SmxPlayerStartedEventArgs)
    Public Delegate Sub OnPlayerStoppedEventHandler(sender As Object, e As SmxPlayerStoppedEventArgs)

#End Region

    Public Enum ExitLoopEnum
        None = 0
        ExitAtNextEnd = 1
        ExitNow = 2
    End Enum

    Public Enum PlayerStateEnum
        Closed = 0
        Closing = 1
        Opening = 2
        Opened = 3
        Cuing = 4 ' was Buffering
        Cued = 5 ' was Buffered
        Playing = 6
        Pausing = 7
        Paused = 8
        Seeking = 9
    End Enum

    Public Enum LoopExitedType
        None
        PlayedToEnd
        ExitedEarly
        Disabled
    End Enum

#Region "Properties"

    Public Shared Property OpenTimeout As TimeSpan = TimeSpan.FromSeconds(4)

    Public Shared Property MinLoopDuration As TimeSpan = TimeSpan.FromSeconds(1)
    ''' <summary>
    ''' MinLoopEndBeforeAudioEnd below takes its default from MinLoopDuration once, when the type is
    ''' initialised (1 second). Overriding MinLoopDuration in the registry does not move it.
    ''' </summary>
    Public Shared Property MaxLoopDuration As TimeSpan = TimeSpan.FromHours(1)

    ''' <summary>
    ''' Sets the minimum position in the audio from which seamless looping is allowed.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property MinLoopStart As TimeSpan = TimeSpan.Zero

    ''' <summary>
    ''' The minimum allowable time between the end of a seamless loop and the end of the audio.
    ''' This prevents a discontinuity right at the end of the audio, for then the audio
    ''' would be partly buffered for playout already when the loop exits early.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property MinLoopEndBeforeAudioEnd As TimeSpan = MinLoopDuration

    ''' <summary>
    ''' If a seek is requested to a position less than this time before the end of the audio,
    ''' the seek is silently ignored. This allows a Seek event to be raised but allows playout
    ''' at the end of the audio to play out fully (and at volume one, rather than being partially
    ''' faded out).
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property MaxSeekBeforeAudioEnd As TimeSpan = TimeSpan.FromSeconds(0.5)

    ''' <summary>
    ''' The maximum number of nested loop levels permitted.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property MaxLoops As Integer = 32

    Public Shared Property CueBufferCount As Integer = 5

    Friend Shared Property MaxQueueDuration As TimeSpan = TimeSpan.FromSeconds(8)

    Friend Shared Property SilenceFlushDuration As TimeSpan = TimeSpan.FromMilliseconds(50)

    ''' <summary>
    ''' When everything else has closed and the NAudio SampleChannel no longer has samples available,
    ''' the RenderLoop thread waits for this time period before stopping the NAudio WaveOut.
    ''' The renderer will probably already be buffered ahead by the renderer and we do not want
    ''' to terminate playback before all the buffering has played out. SMX4 and SMX5 allow a setting
    ''' of PostRenderWaitMS to allow this.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Property PostRenderWait As TimeSpan = TimeSpan.Zero

    ''' <summary>
    ''' The default is one second, and zero requests automatic buffer duration. The setter is
    ''' Friend, so consumers can read the value but only the library, through ReadOverrides, changes
    ''' it.
    ''' </summary>
    Private Shared _AudioClientBufferSize As TimeSpan = TimeSpan.FromSeconds(1) 'NAudio default

    ''' <summary>
    ''' Sets the buffer size to be used by the audio client. "Sets" because a greater requirement may be requested.
    ''' A value of zero sets automatic buffer duration.
    ''' The actual buffer size achieved will be reached when one uses the WasapiOutRT classes.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property AudioClientBufferSize As TimeSpan
        Get
            Return _AudioClientBufferSize
        End Get
        Friend Set
            _AudioClientBufferSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Requests that the real-time priorities of audio threads are adjusted by MMCSS.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Property UseMMCSS As Boolean = True

    ''' <summary>
    ''' The class name used by MMCSS to look up task information in the registry.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Property MMCSSClassName As String = "Audio"

    Friend Shared Property StarvationThreshold As TimeSpan = TimeSpan.FromSeconds(4)

    ''' <summary>
    ''' Determines whether MediaMetadataChanged and _OnMetadataAvailable should ever be raised. 
    ''' False disables these events for all configurations. True allows these events to be raised for non-WAV content.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Property EnableMfStreamMetadata As Boolean = True


    'Note that the Microsoft code for Windows 10 NetSourceWrapper.cpp uses these reg keys. Only three are documented.

    Friend Shared Property MFNETSOURCE_AUTORECONNECTLIMIT As Integer = 4 '-1=infinite, 0=disable!

    Friend Shared Property MFNETSOURCE_BUFFERINGTIME As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>
    ''' This is held in milliseconds as a plain integer, unlike MFNETSOURCE_BUFFERINGTIME, which is
    ''' a TimeSpan. 30000 is 30 seconds.
    ''' </summary>
    Friend Shared Property MFNETSOURCE_MAXBUFFERTIMEMS As Integer = 30000

    Friend Shared Property MFNETSOURCE_ENABLE_PRIVATEMODE As Boolean = True

    Friend Shared Property MFNETSOURCE_THINNINGENABLED As Boolean = False

#End Region

    ''' <summary>
    ''' Set only in the Finally blocks of InitialiseLibrary and TerminateLibrary, from the HRESULT
    ''' each call produced.
    ''' </summary>
    Private Shared _isInitialised As Boolean = False

    ''' <summary>
    ''' Initialise the library, possibly while other threads are concurrently using it.
    ''' </summary>
    ''' <param name="debugMode"></param>
    Public Shared Function InitialiseLibrary(debugMode As DebugMode) As Integer
        If _isInitialised Then
            ' Returns 0 (S_OK), not Errors.SMX5_OK (1000). Repeated calls skip the debug setup,
            ' MFStartup and the registry read.
            Return 0
        Else

            ' Only Normal and Maximum pass the command-line arguments to the debug setup. Any
            ' other mode switches debugging off.
            Select Case debugMode
                Case DebugMode.Normal
                    ___BRDebug.InitDebug("", Environment.GetCommandLineArgs().ToList, DebugMode.Normal)
                Case DebugMode.Maximum
                    ___BRDebug.InitDebug("", Environment.GetCommandLineArgs().ToList, DebugMode.Maximum)
                Case Else
                    ___BRDebug.DebugMode = DebugMode.Off
            End Select

            ___BRDebug.EnterMethod()
            Dim rCode As Integer = -1
            Try

                'While some API calls can perform implicit COM initialisation, some only initialise COM if it hasn't already been initialised.
                rCode = NativeMethods.MFStartup(NativeMethods.MF_SDK_VERSION << 16 Or NativeMethods.MF_API_VERSION, NativeMethods.MFSTARTUP_FULL)
                ' The version argument packs MF_SDK_VERSION into the high 16 bits and
                ' MF_API_VERSION into the low 16 bits. ThrowExceptionForHR raises only for failure
                ' HRESULTs, so a positive success code passes through to the return value.
                Marshal.ThrowExceptionForHR(rCode)

                MMDeviceEnumerator = New MMDeviceEnumerator

                ' Overrides are read after MFStartup and before device enumeration. After
                ' TerminateLibrary, the next InitialiseLibrary reads the registry again.
                ReadOverrides()
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                Throw
            Finally
                ' The flag follows the MFStartup result alone. It is set only when MFStartup
                ' returned zero, so a positive success code leaves the library uninitialised even
                ' though nothing was thrown.
                _isInitialised = (rCode = 0)
                If _isInitialised Then
                    Try
                        ' Enumeration failures are logged and not rethrown, so initialisation
                        ' still reports success.
                        SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
                    Catch ex As Exception
                        ___BRDebug.AppendException2(ex)
                    End Try
                End If

                ___BRDebug.ExitMethod()
            End Try

            Return rCode
        End If

    End Function

    Public Shared Function TerminateLibrary() As Integer

        ' Returns 0 without calling MFShutdown when the library was never initialised or has
        ' already been shut down.
        If Not IsInitialised Then
            Return 0
        Else
            ___BRDebug.EnterMethod()
            Dim rCode As Integer = 1
            Try

                FinalReleaseComObject(MMDeviceEnumerator, NameOf(MMDeviceEnumerator))

                rCode = NativeMethods.MFShutdown
                Marshal.ThrowExceptionForHR(rCode)
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                Throw
            Finally
                ' The flag clears only when MFShutdown returns zero. If releasing the enumerator
                ' throws, rCode keeps its starting value of 1 and the library still reports itself
                ' initialised.
                _isInitialised = (rCode <> 0)
                ___BRDebug.ExitMethod()
            End Try

            Return rCode
        End If

    End Function

    Public Shared ReadOnly Property IsInitialised As Boolean
        Get
            Return _isInitialised
        End Get
    End Property

    ''' <summary>
    ''' Reads overrides into properties from the registry, and then logs all properties.
    ''' </summary>
    ''' <remarks>Must be called by the library initialisation method before any consumer methods
    ''' may be called by a consumer. 
    ''' When SMX needs to measure elapsed time, it must use TimeSpan rather than relying
    ''' on the current system time. Otherwise clock changes could have horrible effects.
    ''' Suitable timers are: Environment.TickCount and System.Diagnostics.Stopwatch.GetTimeStamp.
    ''' DateTime.Now *must not* be used for timing.</remarks>
    Private Shared Sub ReadOverrides()

        ___BRDebug.EnterMethod()

        Try

            ' The key is opened read-only under HKEY_LOCAL_MACHINE. When it is absent, every
            ' property keeps its default and the values are still logged.
            Const key As String = "SOFTWARE\GaldeLio\Smx5"

            Using rk As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(key, False)
                If rk IsNot Nothing Then
                    Dim tempInt32 As Int32

                    ' Each GetValue falls back to the current property value, so a missing
                    ' registry value leaves that setting as it was.
                    Int32.TryParse(CStr(rk.GetValue(NameOf(CueBufferCount), CueBufferCount)), tempInt32)
                    CueBufferCount = tempInt32
                    ' TimeSpan values are stored as text in TimeSpan format with optional days.
                    ' For example, "00:00:08" is eight seconds, while a bare "8" parses as eight
                    ' days.
                    TimeSpan.TryParse(rk.GetValue(NameOf(MaxLoopDuration), MaxLoopDuration).ToString, MaxLoopDuration)
                    Int32.TryParse(CStr(rk.GetValue(NameOf(MaxLoops), MaxLoops)), tempInt32)
                    MaxLoops = tempInt32
                    Int32.TryParse(CStr(rk.GetValue(NameOf(MaxLoopRepeats), MaxLoopRepeats)), tempInt32)
                    MaxLoopRepeats = CUInt(tempInt32)
                    TimeSpan.TryParse(rk.GetValue(NameOf(MaxQueueDuration), MaxQueueDuration).ToString, MaxQueueDuration)
                    TimeSpan.TryParse(rk.GetValue(NameOf(MinLoopDuration), MinLoopDuration).ToString, MinLoopDuration)
                    TimeSpan.TryParse(rk.GetValue(NameOf(MinLoopEndBeforeAudioEnd), MinLoopEndBeforeAudioEnd).ToString, MinLoopEndBeforeAudioEnd)
                    TimeSpan.TryParse(rk.GetValue(NameOf(MinLoopStart), MinLoopStart).ToString, MinLoopStart)
                    TimeSpan.TryParse(rk.GetValue(NameOf(MaxSeekBeforeAudioEnd), MaxSeekBeforeAudioEnd).ToString, MaxSeekBeforeAudioEnd)
                    TimeSpan.TryParse(rk.GetValue(NameOf(OpenTimeout), OpenTimeout).ToString, OpenTimeout)
                    TimeSpan.TryParse(rk.GetValue(NameOf(SilenceFlushDuration), SilenceFlushDuration).ToString, SilenceFlushDuration)
                    TimeSpan.TryParse(rk.GetValue(NameOf(PostRenderWait), PostRenderWait).ToString, PostRenderWait)
                    TimeSpan.TryParse(rk.GetValue(NameOf(AudioClientBufferSize), AudioClientBufferSize).ToString, AudioClientBufferSize)
                    Dim tempBoolean As Boolean
                    ' Booleans are read as text and parse only "True" or "False", in any letter
                    ' case.
                    Boolean.TryParse(CStr(rk.GetValue(NameOf(UseMMCSS), UseMMCSS)), tempBoolean)
                    UseMMCSS = tempBoolean
                    MMCSSClassName = CStr(rk.GetValue(NameOf(MMCSSClassName), MMCSSClassName))
                    TimeSpan.TryParse(rk.GetValue(NameOf(StarvationThreshold), StarvationThreshold).ToString, StarvationThreshold)
                    Boolean.TryParse(CStr(rk.GetValue(NameOf(EnableMfStreamMetadata), EnableMfStreamMetadata)), tempBoolean)
                    EnableMfStreamMetadata = tempBoolean


                    Int32.TryParse(CStr(rk.GetValue(NameOf(MFNETSOURCE_AUTORECONNECTLIMIT), MFNETSOURCE_AUTORECONNECTLIMIT)), MFNETSOURCE_AUTORECONNECTLIMIT)
                    TimeSpan.TryParse(rk.GetValue(NameOf(MFNETSOURCE_BUFFERINGTIME), MFNETSOURCE_BUFFERINGTIME).ToString, MFNETSOURCE_BUFFERINGTIME)
                    'Above frame relates to HTTPS buffering of over 6 minutes! e.g. NPR News stream.
                    Int32.TryParse(CStr(rk.GetValue(NameOf(MFNETSOURCE_MAXBUFFERTIMEMS), MFNETSOURCE_MAXBUFFERTIMEMS)), MFNETSOURCE_MAXBUFFERTIMEMS)
                    Boolean.TryParse(CStr(rk.GetValue(NameOf(MFNETSOURCE_ENABLE_PRIVATEMODE), MFNETSOURCE_ENABLE_PRIVATEMODE)), tempBoolean)
                    MFNETSOURCE_ENABLE_PRIVATEMODE = tempBoolean
                    'So far I have seen no evidence that this makes any difference.
                    Boolean.TryParse(CStr(rk.GetValue(NameOf(MFNETSOURCE_THINNINGENABLED), MFNETSOURCE_THINNINGENABLED)), tempBoolean)
                    MFNETSOURCE_THINNINGENABLED = tempBoolean
                    'So far I have seen no evidence that this makes any difference.
                End If
            End Using

            ' The list records the effective values after any overrides, whether or not the key
            ' existed.
            Dim debugList As New List(Of String)

            debugList.Add($"{NameOf(CueBufferCount)}: {CueBufferCount}")
            debugList.Add($"{NameOf(MaxLoopDuration)}: {MaxLoopDuration.ToString}")
            debugList.Add($"{NameOf(MaxLoops)}: {MaxLoops}")
            debugList.Add($"{NameOf(MaxLoopRepeats)}: {MaxLoopRepeats}")
            debugList.Add($"{NameOf(MaxQueueDuration)}: {MaxQueueDuration.ToString}")
            debugList.Add($"{NameOf(MinLoopDuration)}: {MinLoopDuration.ToString}")
            debugList.Add($"{NameOf(MinLoopEndBeforeAudioEnd)}: {MinLoopEndBeforeAudioEnd.ToString}")
            debugList.Add($"{NameOf(MinLoopStart)}: {MinLoopStart.ToString}")
            debugList.Add($"{NameOf(MaxSeekBeforeAudioEnd)}: {MaxSeekBeforeAudioEnd.ToString}")
            debugList.Add($"{NameOf(OpenTimeout)}: {OpenTimeout.ToString}")
            debugList.Add($"{NameOf(SilenceFlushDuration)}: {SilenceFlushDuration.ToString}")
            debugList.Add($"{NameOf(PostRenderWait)}: {PostRenderWait.ToString}")
            debugList.Add($"{NameOf(AudioClientBufferSize)}: {AudioClientBufferSize.ToString}")
            debugList.Add($"{NameOf(UseMMCSS)}: {UseMMCSS.ToString}")
            debugList.Add($"{NameOf(MMCSSClassName)}: {MMCSSClassName}")
            debugList.Add($"{NameOf(StarvationThreshold)}: {StarvationThreshold.ToString}")

            debugList.Add($"{NameOf(EnableMfStreamMetadata)}: {EnableMfStreamMetadata.ToString}")

            debugList.Add($"{NameOf(MFNETSOURCE_AUTORECONNECTLIMIT)}: {MFNETSOURCE_AUTORECONNECTLIMIT}")
            debugList.Add($"{NameOf(MFNETSOURCE_BUFFERINGTIME)}: {MFNETSOURCE_BUFFERINGTIME.ToString}")
            debugList.Add($"{NameOf(MFNETSOURCE_MAXBUFFERTIMEMS)}: {MFNETSOURCE_MAXBUFFERTIMEMS}")
            debugList.Add($"{NameOf(MFNETSOURCE_ENABLE_PRIVATEMODE)}: {MFNETSOURCE_ENABLE_PRIVATEMODE}")
            debugList.Add($"{NameOf(MFNETSOURCE_THINNINGENABLED)}: {MFNETSOURCE_THINNINGENABLED}")

            ' This is written only when the debug mode is Maximum.
            ___BRDebug.Append2(DebugMode.Maximum, "Configuration: " & Join(debugList.ToArray, System.Environment.NewLine))

        Catch ex As Exception
            ' Errors are logged and not rethrown. Initialisation carries on with whatever values
            ' were read before the failure, and the configuration is then not logged.
            ___BRDebug.AppendException2(ex)
        Finally

            ___BRDebug.ExitMethod()
        End Try

    End Sub

End Class
