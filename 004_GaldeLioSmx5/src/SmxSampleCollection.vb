Imports System.Diagnostics
Imports GaldeLio.Smx5.MediaFoundation

''' <summary>
''' Holds one read result. MFSample may be Nothing, and any COM reference stays with whoever holds
''' this object.
''' </summary>
<DebuggerDisplay("T: {Timestamp}, D: {Duration}")>
Friend Class SmxSampleInfo

    Public Sub New(hr As Integer, flags As Integer, pSample As IMFSample, timestamp As TimeSpan, duration As TimeSpan)
        _HResult = hr
        _StreamFlags = flags
        _MFSample = pSample
        Me.Timestamp = timestamp
        Me.Duration = duration
    End Sub
    Private _HResult As Integer
    Public ReadOnly Property HResult As Integer
        Get
            Return _HResult
        End Get
    End Property


    ''' <summary>
    ''' Combination of flags containing additional information.
    ''' </summary>
    Private _StreamFlags As Integer
    Public ReadOnly Property StreamFlags As Integer
        Get
            Return _StreamFlags
        End Get
    End Property


    ''' <summary>
    ''' The time stamp of the sample or the time of the event.
    ''' </summary>
    Private _Timestamp As TimeSpan
    Public Property Timestamp As TimeSpan
        Get
            Return _Timestamp
        End Get
        Set(value As TimeSpan)
            _Timestamp = value
        End Set
    End Property


    Public ReadOnly Duration As TimeSpan 'this uses a field intead of a property because it is known not to change over the lifetime of the sample


    ''' <summary>
    ''' A pointer to the sample's <see cref="IMFSample"/> interface, or <c>null</c>.
    ''' </summary>
    Private _MFSample As IMFSample
    Public ReadOnly Property MFSample As IMFSample
        Get
            Return _MFSample
        End Get
    End Property

End Class


''' <summary>
''' First-in, first-out queue of read samples. TotalDuration is the running sum of queued durations,
''' which the reader uses as its fill limit.
''' </summary>
<DebuggerDisplay("{Count} samples, D: {TotalDuration}")>
Friend Class SmxSampleCollection
    Implements IDisposable

    Private _TotalDuration As TimeSpan
    Public ReadOnly Property TotalDuration As TimeSpan
        Get
            Return _TotalDuration
        End Get
    End Property

    Private _samples As New List(Of SmxSampleInfo)

    Public ReadOnly Property Count As Object
        Get
            Return _samples.Count
        End Get
    End Property

    Friend Sub Add(sample As SmxSampleInfo)
        ' Nothing is ignored so that TotalDuration stays equal to the sum of the listed durations.
        If sample Is Nothing Then Return
        ' The read thread adds while the player takes, so the list is locked.
        SyncLock _samples
            _samples.Add(sample)
            _TotalDuration += sample.Duration
        End SyncLock
    End Sub


    ''' <summary>
    ''' Releases the queued samples' COM references and drops the entries.
    ''' </summary>
    Friend Sub Clear()
        SyncLock _samples
            For Each s In _samples
                FinalReleaseComObject(s.MFSample, "MFSample")
            Next
            _samples.Clear()
            _TotalDuration = TimeSpan.Zero
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns Nothing when empty. Entries come from the front, and once removed the caller owns
    ''' the sample's COM reference.
    ''' </summary>
    Friend Function GetNext() As SmxSampleInfo
        Dim returnValue As SmxSampleInfo = Nothing
        SyncLock _samples
            If _samples.Any Then
                returnValue = _samples(0)
                _samples.RemoveAt(0)
                If returnValue IsNot Nothing Then
                    _TotalDuration -= returnValue.Duration
                End If
            End If
        End SyncLock
        Return returnValue
    End Function


    Public Sub New()
        ' nothing here
    End Sub

#Region "IDisosable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Only samples still queued are released here; ones already taken by GetNext are
                ' not.
                Clear()
            End If
        End If
        disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
