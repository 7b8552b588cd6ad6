Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Xml.Linq
Imports GaldeLio.Common5

<DataContract>
Public Class ReceiveAEQVirtualGPO
	Inherits DeviceBase2

	Private _udpClient As UdpClient
	Private mbRunning As Boolean
	Private _threadEvent As ManualResetEvent
	Private _data As List(Of Byte)

	Private _mutex As Mutex

	Public Sub New()
		___BRDebug.EnterMethod()

		Me.Description = "Receive From AEQ Virtual GPO"

		' Default input lines is 255
		Me.InputLineCount = 255
		Me.ExtraInputLineCount = 0

		' No additional outputs
		Me.OutputLineCount = 0
		Me.ExtraOutputLineCount = 0

        Dim newLine As Line

        For lineNumber As Integer = 1 To Me.InputLineCount
            newLine = New Line() With {.LineType = HardwareLineTypeEnum.Input, _
                                        .ActiveLow = False, _
                                        .Available = True _
            }
            With newLine
                .Color = System.Drawing.Color.FromArgb(97, 132, 62).ToArgb
                .Description = "Input Line " & CStr(lineNumber)
                .LineIndex = lineNumber
            End With
            Me.Lines.Add(newLine)
        Next

		___BRDebug.ExitMethod()
	End Sub

	Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
		Get
			Return HardwareDeviceTypeEnum.AeqReceiveGpo
		End Get
	End Property

	Public Overrides Sub Close()
		___BRDebug.EnterMethod()

		' Set to non-running
		Me.mbRunning = False

		' Close the listening port
		_udpClient.Close
		' ... and wait for the thread to stop
		_threadEvent.WaitOne(1000)

		' Dispose of the objects
		Try
			_udpClient.Dispose
		Catch ex As Exception
			Dim strMsg As String = String.Format("Error disposing UDP client: {0}", ex.Message)
			___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
		End Try
		Try
			_threadEvent.Dispose
		Catch ex As Exception
			Dim strMsg As String = String.Format("Error disposing thread event: {0}", ex.Message)
			___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)
		End Try

		___BRDebug.ExitMethod()

	End Sub

	Public Overrides Sub ReadInputs()
	End Sub

	Private Sub ReceiveThread()
		___BRDebug.EnterMethod()

		Dim remoteIPEndpoint As IPEndPoint = Nothing

		Me._mutex = New Mutex(True)

		Try
			Do
				Try
					' Wait for the next datagram
					Dim buffer() As Byte = _udpClient.Receive(remoteIPEndpoint)

					' Parse the datagram
					ParseInput(buffer)
				Catch ex As Exception
					If Me.mbRunning Then
						' Unexpected exception: wait and retry rather than exit.
						System.Threading.Thread.Sleep(100)
					End If
				End Try
			Loop While Me.mbRunning
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
		Finally
			Me._mutex.ReleaseMutex()
			Me._mutex.Dispose()
			Me._threadEvent.Set()
		End Try

		___BRDebug.ExitMethod()
	End Sub

	Private Sub ParseInput(ByVal buffer() As Byte)

		' Expecting the experimental message format which is:
		' AEQ_RUN:<lineindex><isset> (total 10 bytes)
		' Where
		' <lineindex> is 1 byte int value 0..255
		' <isset> is 1 byte 0=off, <>= on

		If buffer IsNot Nothing AndAlso buffer.Count = 10 AndAlso _
		 System.Text.Encoding.ASCII.GetString(buffer).StartsWith("AEQ_RUN:") Then

			' NB: line index is 1-based
			Dim idx As Byte = buffer(8)
			Dim isSet As Boolean = Convert.ToBoolean(buffer(9))

			' Change state of line index
			Dim theLine As Line = (From l As Line In Lines Where l.LineIndex = idx).FirstOrDefault()
			If theLine IsNot Nothing Then
				ChangeLineState(theLine, isSet, If(isSet, HardwareLineStateEnum.On, HardwareLineStateEnum.Off))
			End If
		End If

	End Sub

	Public Overrides Sub WriteOutputs()
	End Sub

	Public Overrides Function Open() As Boolean
		___BRDebug.EnterMethod()

		Try
			Me._udpClient = New UdpClient(AddressFamily.InterNetwork)
			_udpClient.ExclusiveAddressUse = False
			_udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True) ' allow multiple subscribers
			Dim ipEndPoint2 As IPEndPoint

			ipEndPoint2 = New IPEndPoint(IPAddress.Any, Hardware.DefaultAeqPort)
			_udpClient.Client.Bind(ipEndPoint2)

			_threadEvent = New ManualResetEvent(False)
			Me._data = New List(Of Byte)()
			ThreadPool.QueueUserWorkItem(Sub() ReceiveThread())

			' Allow the receive thread to run
			Me.mbRunning = True
			Return True
		Catch ex As Exception
			___BRDebug.AppendException2(ex)
		Finally
			___BRDebug.ExitMethod()
		End Try
	End Function

	Public Overrides Function GetAdditionalParametersXml() As XElement
		Return Nothing
    End Function

    Public Overrides Function SetAdditionalParametersXml(ByVal node As XElement) As Boolean
        Return True
    End Function

    ' Get any state-change events which have occured since the device was last polled
    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        GetEvents = New List(Of HardwareEvent)
        For Each theLine As Line In (From line In Me.Lines Select line)
            If theLine.IsOn <> theLine.WasOn Or theLine.State <> theLine.PreviousState Then
                GetEvents.Add(New HardwareEvent(Me, theLine, Me.ServerInfo))
            End If
        Next
    End Function

    REM Tell the device to change the state of a line
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean

        REM Do nothing more if state is already set
        ChangeLineState = False
        If Not theLine Is Nothing Then
            With theLine
                If nowIsOn <> .IsOn Or newState <> .State Then
                    .WasOn = .IsOn
                    .PreviousState = .State
                    .IsOn = nowIsOn
                    .State = newState
                    ChangeLineState = True
                End If
            End With
        End If
    End Function

    REM Set previous states to current states in preparation for next attempt to change states
    Protected Friend Overrides Sub ResetInputLineStates()
            For Each theLine As Line In Me.Lines
                With theLine
                    .WasOn = .IsOn
                    .PreviousState = .State
                End With
            Next
    End Sub


End Class
