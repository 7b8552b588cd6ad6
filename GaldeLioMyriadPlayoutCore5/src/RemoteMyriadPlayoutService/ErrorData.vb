Namespace RemoteMyriadPlayoutService

    ''' <summary>
    ''' Why a playout service call failed, sent as the body of its fault.
    ''' </summary>
    <DataContract>
    Public Class ErrorData

        Public Sub New(reason As String, Optional detail As String = "")
            Me.Reason = reason
            Me.Detail = detail
        End Sub

        <DataMember> Public Property Reason As String
        <DataMember> Public Property Detail As String

    End Class

End Namespace
