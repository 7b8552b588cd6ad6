' Handles the station's OCP network link: when control is granted it sends the requests "GET CGR
' INS" and "GET CG INS,INUSE", and it answers any incoming message beginning with GET_INFORMATION,
' in any letter case, with the current hour info followed by the current and next log items.
Imports GaldeLio.MyriadPlayoutCore5

Public Class OcpConnection

    Inherits MyriadNetConnectionBase

#Region "Class Properties"

    ''' <summary>
    ''' The user logged in to the program.
    ''' </summary>
    Public Property CurrentUser As MyriadDatabaseCore5.MyriadUser

    Public Overrides ReadOnly Property NetworkType As NetworkTypeEnum
        Get
            Return NetworkTypeEnum.Ocp
        End Get
    End Property

#End Region

#Region "Constructor"

    Sub New(stationId As Integer)

        MyBase.New(stationId)

    End Sub


#End Region

#Region "Message Handling"


    Protected Overrides Sub DoControlEndedWork()

    End Sub

    Protected Overrides Sub DoControlGrantedWork()

        SendMessage("GET CGR INS")

        SendMessage("GET CG INS,INUSE")

    End Sub


    Protected Overrides Sub DoProcessRecievedMessageWork(messageText As String)

        ' Empty messages are dropped before the prefix test, and any other text is ignored.
        If messageText = "" Then Exit Sub

        If messageText.StartsWith("GET_INFORMATION", StringComparison.InvariantCultureIgnoreCase) Then

            SendCurrentHourInfo()

            SendCurrentAndNextLogItems()


        End If

    End Sub

#End Region

End Class
