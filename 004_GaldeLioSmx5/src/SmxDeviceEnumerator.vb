' Builds lists of active audio endpoints for the render or capture flow, turning each endpoint
' into an SmxDeviceInfo with its mix format, name, endpoint ID and, where obtainable, a legacy
' wave device number. EnumerateDevices first tries to get a DirectSound private property set from
' dsound.dll, which sets the shared WaveDeviceIdsEnabled flag. It then walks the endpoint
' collection and hands each device, together with that property set, to GetDevice.
' GetDefaultRenderDevice and GetDefaultCaptureDevice reuse GetDevice without the property set, so
' their results carry index -1 and wave ID -1. The Smx library must be initialised first, and COM
' objects and native buffers are released in Finally blocks.
Imports GaldeLio.Smx5.COM
Imports GaldeLio.Smx5.MediaFoundation
Imports GaldeLio.Smx5.CoreAudio
Imports System.Runtime.InteropServices

Public NotInheritable Class SmxDeviceEnumerator

#Region " Legacy DSound Winmm Id Support "

    ''' <summary>
    ''' Signature for the DllGetClassObject export fetched from dsound.dll; the Guids are marshalled
    ''' as pointers to GUID structures and the created object comes back as an IUnknown.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function DllGetClassObjectDelegate(<[In], MarshalAs(UnmanagedType.LPStruct)> guid As Guid, <[In], MarshalAs(UnmanagedType.LPStruct)> iid As Guid, <Out, MarshalAs(UnmanagedType.IUnknown)> ByRef obj As Object) As Integer

    ''' <summary>
    ''' Shared result of the last render enumeration. EnumerateDevices clears it at the start and
    ''' later replaces it with a new sorted list, so a render enumeration that throws after the
    ''' clear leaves it empty.
    ''' </summary>
    Private Shared _RenderDevices As New List(Of SmxDeviceInfo)
    Public Shared Property RenderDevices As List(Of SmxDeviceInfo)
        Get
            Return _RenderDevices
        End Get
        Set(value As List(Of SmxDeviceInfo))
            _RenderDevices = value
        End Set
    End Property
    ''' <summary>
    ''' Capture counterpart of RenderDevices, kept the same way by EnumerateDevices.
    ''' </summary>
    Private Shared _CaptureDevices As New List(Of SmxDeviceInfo)
    Public Shared Property CaptureDevices As List(Of SmxDeviceInfo)
        Get
            Return _CaptureDevices
        End Get
        Set(value As List(Of SmxDeviceInfo))
            _CaptureDevices = value
        End Set
    End Property

    ''' <summary>
    ''' Set by each EnumerateDevices call to whether the DirectSound property set could be created;
    ''' GetDevice reads it to decide whether to look up a wave device ID. It stays False until the
    ''' first enumeration.
    ''' </summary>
    Private Shared _WaveDeviceIdsEnabled As Boolean
    Public Shared ReadOnly Property WaveDeviceIdsEnabled As Boolean
        Get
            Return _WaveDeviceIdsEnabled
        End Get
    End Property

#End Region

#Region "IMMDevice index method"

    ''' <summary>
    ''' Returns all the active Smx devices of the specified type that are currently installed in the system.
    ''' </summary>
    ''' <param name="deviceType">The audio data flow for the device (render devices send data to an output / capture devices receives data from an input).</param>
    Public Shared Function EnumerateDevices(deviceType As Smx.DeviceTypeEnum) As IEnumerable(Of SmxDeviceInfo)

        ' Smx.MMDeviceEnumerator is used below, so the library must be initialised first.
        If Not Smx.IsInitialised Then _
            Throw New InvalidOperationException($"The Smx library must be initialised before {NameOf(SmxDeviceEnumerator)} can be used.")

        ___BRDebug.EnterMethod()

        Dim pClassFactory As IClassFactory = Nothing
        Dim pKsPropertySet As IKsPropertySet = Nothing
        Dim pDevices As IMMDeviceCollection = Nothing
        Dim pDefaultDevice As SmxDeviceInfo = Nothing
        Dim pDevice As IMMDevice = Nothing
        Dim hModule As IntPtr

        Dim results As New List(Of SmxDeviceInfo)

        Try
            ' Any failure in this block, such as a missing export or a failing HRESULT, only
            ' disables wave device IDs; enumeration still proceeds with pKsPropertySet left
            ' Nothing.
            hModule = NativeMethods.LoadLibraryW("dsound.dll")
            Dim DllGetClassObject As DllGetClassObjectDelegate = Marshal.GetDelegateForFunctionPointer(NativeMethods.GetProcAddress(hModule, "DllGetClassObject"), GetType(DllGetClassObjectDelegate))

            ' Asks the DirectSound class object for a class factory, then asks the factory for an
            ' IKsPropertySet; ThrowExceptionForHR turns a failing HRESULT into an exception caught
            ' below.
            Dim hr As Integer = DllGetClassObject(Guids.CLSID_DirectSoundPrivate, Guids.IID_IClassFactory, pClassFactory)
            Marshal.ThrowExceptionForHR(hr)

            hr = pClassFactory.CreateInstance(Nothing, Guids.IID_IKsPropertySet, pKsPropertySet)
            Marshal.ThrowExceptionForHR(hr)

            _WaveDeviceIdsEnabled = True
        Catch ex As Exception
            _WaveDeviceIdsEnabled = False
        End Try
        Try
            If deviceType = Smx.DeviceTypeEnum.Render Then
                ' The shared list is emptied before enumerating and is only refilled once the
                ' whole pass succeeds.
                RenderDevices.Clear()
                ' The default device is fetched first so that its ID can be matched against each
                ' enumerated device after sorting.
                pDefaultDevice = GetDefaultRenderDevice()
            ElseIf deviceType = Smx.DeviceTypeEnum.Capture Then
                CaptureDevices.Clear()
                pDefaultDevice = GetDefaultCaptureDevice()
            Else
                Throw New ArgumentException("The device type specified is invalid.")
            End If

            ' Receives the count of active endpoints from GetCount.
            Dim lpWaveDevice As Integer = 0

            ' Enumerate through all active IMMDevices
            Smx.MMDeviceEnumerator.EnumAudioEndpoints(CType(If(deviceType = Smx.DeviceTypeEnum.Render, 0, 1), DataFlow), DeviceState.DEVICE_STATE_ACTIVE, pDevices)
            pDevices.GetCount(lpWaveDevice)

            For deviceIndex As Integer = 0 To lpWaveDevice - 1
                ' Releases the device from the previous pass before the variable is reused; the
                ' last one is released in Finally.
                FinalReleaseComObject(pDevice, NameOf(pDevice))
                Try
                    pDevices.Item(deviceIndex, pDevice)
                Catch ex As Exception
                    'device probably unplugged from system (or adapter for USB devices), just skip the device
                    Continue For
                End Try
                ' GetDevice logs the error and returns Nothing for a device it cannot read, so
                ' such devices are left out rather than stopping the loop.
                Dim hwDevice As SmxDeviceInfo = GetDevice(pDevice, deviceType, deviceIndex, pKsPropertySet)
                If hwDevice IsNot Nothing Then results.Add(hwDevice)
            Next

            ' The list is sorted by name, so a device's position in it need not match its Index,
            ' which keeps the enumeration order.
            results.Sort(Function(a, b) a.Name.CompareTo(b.Name))
            If pDefaultDevice IsNot Nothing Then
                For Each device As SmxDeviceInfo In results
                    ' Compares endpoint ID strings; when no default could be read, every IsDefault
                    ' keeps its False default.
                    device.IsDefault = device.ID.Equals(pDefaultDevice.ID)
                Next
            End If
            If deviceType = Smx.DeviceTypeEnum.Render Then
                ' The shared property gets the new list rather than having the cleared one
                ' refilled, so callers still holding the old reference see an empty list.
                RenderDevices = results
            ElseIf deviceType = Smx.DeviceTypeEnum.Capture Then
                CaptureDevices = results
            End If
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            FinalReleaseComObject(pDevices, NameOf(pDevices))
            FinalReleaseComObject(pDevice, NameOf(pDevice))
            FinalReleaseComObject(pClassFactory, NameOf(pClassFactory))
            FinalReleaseComObject(pKsPropertySet, NameOf(pKsPropertySet))
            ' Frees the dsound.dll module loaded at the start, after the COM objects obtained from
            ' it have been released.
            NativeMethods.FreeLibrary(hModule)
            ___BRDebug.ExitMethod()
        End Try

        Return results
    End Function

    Public Shared Function GetDefaultRenderDevice() As SmxDeviceInfo

        ___BRDebug.EnterMethod()

        Dim pDefaultDevice As IMMDevice = Nothing
        Dim result As SmxDeviceInfo = Nothing

        Try
            ' Uses the Console role. A failure here is logged and rethrown, while a failure inside
            ' GetDevice yields a Nothing result instead.
            Smx.MMDeviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Console, pDefaultDevice)

            ' Index -1 and no property set mark a device that did not come from the enumeration;
            ' its wave device ID stays -1.
            result = GetDevice(pDefaultDevice, Smx.DeviceTypeEnum.Render, -1, Nothing)
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            FinalReleaseComObject(pDefaultDevice, "pDevice")

            ___BRDebug.ExitMethod()
        End Try

        Return result
    End Function

    Public Shared Function GetDefaultCaptureDevice() As SmxDeviceInfo

        ___BRDebug.EnterMethod()

        Dim pDefaultDevice As IMMDevice = Nothing
        Dim result As SmxDeviceInfo = Nothing

        Try
            ' Same steps as GetDefaultRenderDevice, but for the capture flow.
            Smx.MMDeviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Console, pDefaultDevice)

            result = GetDevice(pDefaultDevice, Smx.DeviceTypeEnum.Capture, -1, Nothing)
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            FinalReleaseComObject(pDefaultDevice, "pDevice")

            ___BRDebug.ExitMethod()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads one endpoint into an SmxDeviceInfo: the mix format from an activated IAudioClient, the
    ''' name and ID from the device, and the wave device ID through pKsPropertySet when one is
    ''' given. Any exception is logged and Nothing is returned instead of throwing.
    ''' </summary>
    Private Shared Function GetDevice(pDevice As IMMDevice, deviceType As Smx.DeviceTypeEnum, index As Integer, pKsPropertySet As IKsPropertySet) As SmxDeviceInfo

        ___BRDebug.EnterMethod()

        Dim pPtrMMDeviceGUID As IntPtr = IntPtr.Zero
        Dim pPtrPropertyName As IntPtr = IntPtr.Zero
        Dim pClient As IAudioClient = Nothing
        Dim pPropertyStore As IPropertyStore = Nothing
        Dim device As SmxDeviceInfo = Nothing

        Try
            Dim nSmxPlugins As UInteger
            Dim lpFreq As Integer
            Dim lpBitsPerSample As Integer
            Dim lpChannelMode As Integer
            Dim tempObject As Object = Nothing
            Dim pv As PropVariant
            ' Stays -1 when no property set is given or the lookup fails; it is stored through
            ' CShort.
            Dim waveDeviceId As Integer = -1

            'Activate an IAudioClient on the device
            pDevice.Activate(Guids.IID_IAudioClient, CLS_CTX.INPROC_SERVER, IntPtr.Zero, tempObject)
            pClient = DirectCast(tempObject, IAudioClient)

            'Get the device mix format
            Dim pwfmt As New SmxTypes.WAVEFORMATEX

            ' Caller-allocated buffer, sized for WAVEFORMATEX, from which the mix format is read;
            ' it is freed in Finally.
            pPtrMMDeviceGUID = Marshal.AllocCoTaskMem(Marshal.SizeOf(Of SmxTypes.WAVEFORMATEX)(pwfmt))

            pClient.GetMixFormat(pPtrMMDeviceGUID)
            pwfmt = DirectCast(Marshal.PtrToStructure(pPtrMMDeviceGUID, GetType(SmxTypes.WAVEFORMATEX)), SmxTypes.WAVEFORMATEX)

            ' Channels divided by two, then rounded by CUInt's banker's rounding: 2 channels give
            ' 1, 6 give 3, 1 gives 0 (0.5 rounds to even), and 3 gives 2 (1.5 rounds to 2).
            nSmxPlugins = CUInt(pwfmt.nChannels / 2)
            lpFreq = CInt(pwfmt.nSamplesPerSec)
            lpBitsPerSample = pwfmt.wBitsPerSample
            lpChannelMode = pwfmt.nChannels

            pDevice.OpenPropertyStore(StorageAccessMode.STGM_READ, pPropertyStore)
            Dim deviceId As New PropertyKey(PropertyKeys.PKEY_Device_FriendlyName, 14)
            pPropertyStore.GetValue(deviceId, pv)
            Dim strDeviceName As String = Marshal.PtrToStringUni(pv.pointerValue)
            ' The name is copied into a managed string before the PROPVARIANT buffer is freed.
            Marshal.FreeCoTaskMem(pv.pointerValue)

            'Get the device ID
            pDevice.GetId(pPtrPropertyName)
            ' The native ID string is freed in Finally after this copy.
            Dim strDevId As String = Marshal.PtrToStringUni(pPtrPropertyName)

            ' Errors in this block only leave waveDeviceId at -1; the device is still built and
            ' returned.
            If WaveDeviceIdsEnabled AndAlso pKsPropertySet IsNot Nothing Then
                Try
                    Dim DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_GUID As New PropertyKey(Guids.PKEY_AudioEndpoint_GUID, 4)
                    Dim dsDesc As New SmxTypes.DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA

                    pPropertyStore.GetValue(DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_GUID, pv)
                    Dim strEndpointGuid As String = Marshal.PtrToStringAuto(pv.pointerValue)
                    Marshal.FreeCoTaskMem(pv.pointerValue)
                    ' Guid.Parse throws if the property text is not a GUID, and the outer Catch
                    ' absorbs that.
                    dsDesc.DeviceId = Guid.Parse(strEndpointGuid)

                    Dim ptrInstanceData As IntPtr
                    Dim ptrOutputBuffer As IntPtr
                    Dim outputBufferSize As Integer
                    Try
                        ptrInstanceData = Marshal.AllocHGlobal(Marshal.SizeOf(Of SmxTypes.DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA)(dsDesc))
                        Marshal.StructureToPtr(dsDesc, ptrInstanceData, True)
                        ' The first query passes the request structure and reports, in
                        ' outputBufferSize, the size the result needs.
                        pKsPropertySet.[Get](Guids.DSPROPSETID_DirectSoundDevice, 6, IntPtr.Zero, 0, ptrInstanceData, Marshal.SizeOf(Of SmxTypes.DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA)(dsDesc), outputBufferSize)

                        ' A buffer of the reported size is seeded with the same request data,
                        ' queried again, and read back as the description structure.
                        ptrOutputBuffer = Marshal.AllocHGlobal(outputBufferSize)
                        Marshal.StructureToPtr(dsDesc, ptrOutputBuffer, True)

                        Marshal.ThrowExceptionForHR(pKsPropertySet.[Get](Guids.DSPROPSETID_DirectSoundDevice, 6, IntPtr.Zero, 0, ptrOutputBuffer, outputBufferSize, outputBufferSize))

                        dsDesc = DirectCast(Marshal.PtrToStructure(ptrOutputBuffer, GetType(SmxTypes.DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA)), SmxTypes.DSPROPERTY_DIRECTSOUNDDEVICE_DESCRIPTION_DATA)
                        waveDeviceId = CInt(dsDesc.WaveDeviceId)
                    Catch ex As Exception
                        ___BRDebug.AppendException2(ex)
                    Finally
                        ' Both buffers are freed whether or not the queries succeeded.
                        Marshal.FreeHGlobal(ptrInstanceData)
                        Marshal.FreeHGlobal(ptrOutputBuffer)
                    End Try
                Catch ex As Exception
                    ___BRDebug.AppendException2(ex)
                End Try
            End If

            ' Trims the ID and name; the mix format's channel count becomes the format's channel
            ' value.
            device = New SmxDeviceInfo(strDevId.Trim(), strDeviceName.Trim(), deviceType, nSmxPlugins, index, CShort(waveDeviceId))
            device.SetFormat(New SmxAudioFormat(CInt(lpFreq), CInt(lpBitsPerSample), CType(lpChannelMode, SmxTypes.SmxChannelsEnum)))

            ' Log the device information
            Dim s As String = $"Found '{device.Name}', {lpFreq}Hz, {deviceType.ToString()}"
            ___BRDebug.Append(s, DebugMode.Normal, DebugIndent.None)
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
        Finally
            ' The mix-format buffer, the ID string and both COM objects are released on every
            ' path, including the failure path that returns Nothing.
            Marshal.FreeCoTaskMem(pPtrMMDeviceGUID)
            Marshal.FreeCoTaskMem(pPtrPropertyName)
            FinalReleaseComObject(pClient, "client")
            FinalReleaseComObject(pPropertyStore, "propStore")

            ___BRDebug.ExitMethod()
        End Try

        Return device
    End Function

#End Region

End Class
