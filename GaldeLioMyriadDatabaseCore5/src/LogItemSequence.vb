''' <summary>
''' The place of an item in a station's log: its hour (SequenceBase: whole hours since 0001-01-01
''' UTC) times IndexesPerHour, plus its index within the hour. Sequences sort in log order. The
''' value is also the reference of the item at that place (LogItem.Reference); the empty sequence
''' (0) is no place.
''' </summary>
Public Structure LogItemSequence

    Public Const IndexesPerHour As Long = 10000

    Public ReadOnly Property Value As Long

    Public Sub New(value As Long)
        Me.Value = value
    End Sub

    Public Sub New(sequenceBase As Integer, index As Integer)
        Value = sequenceBase * IndexesPerHour + index
    End Sub

    ''' <summary>
    ''' The hour is the one hourUtc falls in.
    ''' </summary>
    Public Sub New(hourUtc As Date, index As Integer)
        Value = (hourUtc.Ticks \ TimeSpan.TicksPerHour) * IndexesPerHour + index
    End Sub

    ''' <summary>
    ''' The hour that utc falls in, as a SequenceBase.
    ''' </summary>
    Public Shared Function GetSequenceBaseFromUtcDateTime(utc As Date) As Integer
        Return CInt(utc.Ticks \ TimeSpan.TicksPerHour)
    End Function

    Public ReadOnly Property SequenceBase As Integer
        Get
            Return CInt(Value \ IndexesPerHour)
        End Get
    End Property

    Public ReadOnly Property Reference As Long
        Get
            Return Value
        End Get
    End Property

    Public ReadOnly Property HourStartDateTimeUtc As Date
        Get
            Return New Date((Value \ IndexesPerHour) * TimeSpan.TicksPerHour, DateTimeKind.Utc)
        End Get
    End Property

    Public ReadOnly Property Index As Integer
        Get
            Return CInt(Value Mod IndexesPerHour)
        End Get
    End Property

End Structure
