' Declares the delegate signatures for the server's events, stores a new patch bay, saves
' configuration under the profile's local files directory, and reports the running assembly's
' version. Closed and faulted handlers take plain EventArgs, while every client-related handler
' takes HardwareRequestEventArgs describing the request.
Imports System.IO

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

#Region " EVENTS "

    Public Delegate Sub ClosedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Delegate Sub FaultedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Delegate Sub ClientRegisteredEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

    Public Delegate Sub ClientUnregisteredEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

    Public Delegate Sub ClientTimedOutEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

    Public Delegate Sub ClientSubscribeEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

    Public Delegate Sub ClientUnsubscribeEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

    Public Delegate Sub ClientSetHardwareLineEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

    Public Delegate Sub ClientQueryHardwareEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

    Public Delegate Sub ClientCommunicationErrorEventHandler(ByVal sender As Object, ByVal e As HardwareRequestEventArgs)

#End Region

#Region "Configuration"


    ''' <summary>
    ''' Tell the hardware service to setup its relays based on the configuration
    ''' of a patchbay.
    ''' </summary>
    ''' <param name="config">Patch bay configuration</param>
    ''' <returns>OK, or indication of failure</returns>
    ''' <remarks>This is a user-initiated change so we MUST write it to disk</remarks>
    Public Function SetPatchBayConfiguration(config As PatchBay) As HardwareReturnCodeEnum

        ' The patch bay is kept in memory before any disk work, so it stays in effect even when
        ' the directory step fails and an error code is returned.
        mPatchBay = config

        Dim sFolder As String = ___BRGeneral.GetLocalFilesDirectory(mProfileName) & "\" & "Hardware Service v5\"
        Try
            ' CreateDirectory succeeds silently when the folder already exists; only an exception
            ' here yields FilePatchBayConfigurationError, and in that case nothing is written.
            Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            ___BRDebug.ExitMethod("Create directory failed : " & ex.Message)
            Return HardwareReturnCodeEnum.FilePatchBayConfigurationError
        End Try

        ' The folder path already ends in a backslash, so appending the file name gives the full
        ' target path.
        sFolder = sFolder & Hardware.ConfigFilename
        WriteConfiguration(mProfileName, mConfig, sFolder)
        Return HardwareReturnCodeEnum.OK
    End Function


#End Region

#Region " GetVersion "

    Public Function GetVersion() As Version Implements IHardwareServer.GetVersion
        ' Reports the version of the assembly holding this server code, not the version of any
        ' connected client.
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Version
    End Function

#End Region

End Class
