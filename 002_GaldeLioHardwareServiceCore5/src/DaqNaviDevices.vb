Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports Automation.BDaq
Imports GaldeLio.Common5

Public Class DaqNaviDevices

	REM Array of available instantDI controls
	Private Shared mInputDevices(999) As Automation.BDaq.InstantDiCtrl
	REM Array of available instantD0 controls
	Private Shared mOutputDevices(999) As Automation.BDaq.InstantDoCtrl

	REM Routine to check if device is available...
	Public Shared Function GetInputDevicePresent(ByRef DeviceNumber As Integer) As AvailabilityEnum
		GetInputDevicePresent = AvailabilityEnum.Enabled
		If DeviceNumber < 0 OrElse DeviceNumber > mInputDevices.GetUpperBound(0) Then
			GetInputDevicePresent = AvailabilityEnum.Missing
			Exit Function
		End If
		If mInputDevices(DeviceNumber) Is Nothing Then
			GetInputDevicePresent = AvailabilityEnum.Missing
			Exit Function
		End If
		If Not mInputDevices(DeviceNumber).Initialized Then
			GetInputDevicePresent = AvailabilityEnum.Missing
			Exit Function
		End If
	End Function

	Public Shared Function GetOutputDevicePresent(ByRef DeviceNumber As Integer) As Boolean
		GetOutputDevicePresent = True
		If DeviceNumber < 0 OrElse DeviceNumber > mOutputDevices.GetUpperBound(0) Then
			GetOutputDevicePresent = False
			Exit Function
		End If
		If mOutputDevices(DeviceNumber) Is Nothing Then
			GetOutputDevicePresent = False
			Exit Function
		End If
		If Not mOutputDevices(DeviceNumber).Initialized Then
			GetOutputDevicePresent = False
			Exit Function
		End If
	End Function

	REM Read the I/O port value from the specified DaqNavi device
	REM Returns zero if OK, otherwise error code
	Public Shared Function Read(ByRef DeviceHandle As Integer, ByRef PortNumber As Integer, _
	 ByRef Data As Byte) As Integer
		Try
			Read = mInputDevices(DeviceHandle).Read(PortNumber, Data)
		Catch ex As Exception
			Read = -536805377
		End Try
	End Function

	REM Write the I/O port value to the specified DaqNavi device
	REM Returns zero if OK, otherwise error code
	Public Shared Function Write(ByRef DeviceHandle As Integer, ByRef PortNumber As Integer, _
	 ByRef Data As Byte) As Integer
		Try
			Write = mOutputDevices(DeviceHandle).Write(PortNumber, Data)
		Catch ex As Exception
			Write = -536805377
		End Try
	End Function

	Public Function QueryDevices() As List(Of DeviceBase)
		Dim DeviceReference As Integer = 0
		Dim pIdx As Integer = 0
		Dim devices As New List(Of DeviceBase)
		Dim found As DAQNaviDevice = Nothing
		Dim strMsg As String

		Try
			REM BioDAQ method to enumerate devices
			Dim del As New BDaqEnumerator.EnumDeviceDelegate( _
			 Function(args As BDaqEnumerator.EnumDeviceArgs) As Boolean
				 If pIdx = 1000 Then
					 Return False
				 End If

				 REM Found a device ... is it a DaqNavi?
				 found = New DAQNaviDevice
				 found.Description = args.Description
				 found.DeviceHandle = args.DeviceNumber
				 found.DeviceReference = DeviceReference
				 Dim diCtrl As New InstantDiCtrl
				 Dim DevInfo As DeviceInformation = New DeviceInformation
				 DevInfo.DeviceNumber = args.DeviceNumber
				 diCtrl.SelectedDevice = DevInfo
				 found.InputLineCount = diCtrl.PortCount * 8
				 found.ExtraInputLineCount = 0
				 diCtrl.Cleanup()
				 For LineNumber As Integer = 1 To found.InputLineCount
					 Dim NewLine As New Line
					 NewLine.LineType = HardwareLineTypeEnum.Input
					 NewLine.LineIndex = LineNumber
					 NewLine.Description = "Input Line " & CStr(LineNumber)
					 NewLine.Color = Color.Green.ToArgb
					 NewLine.ActiveLow = True
					 found.Lines.Add(NewLine)
				 Next
				 Dim doCtrl As New InstantDoCtrl
				 DevInfo = New DeviceInformation
				 DevInfo.DeviceNumber = args.DeviceNumber
				 doCtrl.SelectedDevice = DevInfo
				 found.OutputLineCount = doCtrl.PortCount * 8
				 found.ExtraOutputLineCount = 0
				 doCtrl.Cleanup()
				 For lineNo As Integer = found.InputLineCount + 1 To found.InputLineCount + found.OutputLineCount
					 Dim NewLine As New Line
					 NewLine.LineType = HardwareLineTypeEnum.Output
					 NewLine.LineIndex = lineNo
					 NewLine.Description = "Output Line " & CStr(lineNo)
					 NewLine.Color = Color.Blue.ToArgb
					 found.Lines.Add(NewLine)
				 Next

				 Dim foundMsg As String = "Found DAQ device " & found.Description
				 ___BRDebug.Append(foundMsg, DebugMode.Normal, DebugIndent.None)

				 REM Disable it initially
				 found.Availability = AvailabilityEnum.Disabled

				 REM Add the device to the list of devices
				 devices.Add(found)

				 REM Increment DeviceReference
				 DeviceReference += 1

				 REM Increment device number count
				 pIdx += 1

				 REM Continue to next device...
				 Return True
			 End Function)

			strMsg = "Enumerating DAQ devices"
			___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
			BDaqEnumerator.EnumerateDevices(del)
		Catch ex As Exception
			strMsg = "Error enumerating DAQ devices : " & ex.Message
			___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
		End Try

		Return devices
	End Function

	Public Shared Function InitialiseDevices(ByRef hardwareDevs() As DeviceBase) As Boolean
		Try
			REM Scan for existing devices and set the maximum count
			Dim i As Integer
			For i = 0 To 999
				If i >= hardwareDevs.Count Then
					Exit For
				End If
				Dim theDev As DeviceBase = hardwareDevs(i)
				If Not theDev Is Nothing Then
					If theDev.Type = HardwareDeviceTypeEnum.AdvantechDAQNavi Then
						Dim strMsg As String = "Initialising DAQ device " & CStr(theDev.DeviceHandle)
						___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
						REM initialise the device
						REM First the input control...
						If mInputDevices(theDev.DeviceHandle) IsNot Nothing Then
							If mInputDevices(theDev.DeviceHandle).Initialized Then
								mInputDevices(theDev.DeviceHandle).Cleanup()
								mInputDevices(theDev.DeviceHandle) = Nothing
							End If
						End If
						mInputDevices(theDev.DeviceHandle) = New InstantDiCtrl
						Try
							Dim deviceInfo As New DeviceInformation
							deviceInfo.DeviceNumber = theDev.DeviceHandle

							deviceInfo.DeviceMode = AccessMode.ModeWriteWithReset
							deviceInfo.ModuleIndex = 0
							REM The seletedDevice and devicenumber property value must be describes an
							REM existing board's information. Or OpenDevice() will return a connection with error information
							mInputDevices(theDev.DeviceHandle).SelectedDevice = deviceInfo
							strMsg = "Input Device is: " & CStr(mInputDevices(theDev.DeviceHandle).SelectedDevice.Description)
							___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
						Catch ex As Exception
							strMsg = "Error initialising DAQ input device " & CStr(i) & " : " & ex.Message
							___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
						End Try

						REM Now the output control...
						If mOutputDevices(theDev.DeviceHandle) IsNot Nothing Then
							If mOutputDevices(theDev.DeviceHandle).Initialized Then
								mOutputDevices(theDev.DeviceHandle).Cleanup()
								mOutputDevices(theDev.DeviceHandle) = Nothing
							End If
						End If
						mOutputDevices(theDev.DeviceHandle) = New InstantDoCtrl
						Try
							Dim deviceInfo As New DeviceInformation
							deviceInfo.DeviceNumber = theDev.DeviceHandle

							deviceInfo.DeviceMode = AccessMode.ModeWriteWithReset
							deviceInfo.ModuleIndex = 0
							REM The seletedDevice and devicenumber property value must be describes an
							REM existing board's information. Or OpenDevice() will return a connection with error information
							mOutputDevices(theDev.DeviceHandle).SelectedDevice = deviceInfo
							strMsg = "Output Device is: " & CStr(mInputDevices(theDev.DeviceHandle).SelectedDevice.Description)
							___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
						Catch ex As Exception
							strMsg = "Error initialising DAQ output device " & CStr(i) & " : " & ex.Message
							___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
						End Try
					End If
				End If
			Next i

			Return True
		Catch ex As Exception
				Dim strMsg As String = "Error initialising DAQ devices: " & ex.Message
				___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
				Return False
		End Try
	End Function

	Public Shared Function TerminateDevices() As Boolean
		Try
			Dim i As Integer
			For i = 0 To 999
				If Not mInputDevices(i) Is Nothing Then
					If mInputDevices(i).Initialized Then
						Try
							mInputDevices(i).Cleanup()
						Catch ex As Exception
						End Try
						Try
							mInputDevices(i).Dispose()
						Catch ex As Exception
						End Try
					End If
				End If
				If Not mOutputDevices(i) Is Nothing Then
					If mOutputDevices(i).Initialized Then
						Try
							mOutputDevices(i).Cleanup()
						Catch ex As Exception
						End Try
						Try
							mOutputDevices(i).Dispose()
						Catch ex As Exception
						End Try
					End If
				End If
			Next i

			Dim strMsg As String = "DAQ Devices terminated"
			___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)

			Return True
		Catch ex As Exception
				Dim strMsg As String = "Error terminating DAQ devices: " & ex.Message
				___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)

				Return False
		End Try
	End Function

End Class
