Imports System.ComponentModel
Imports NotesTypeEnum = GaldeLio.MyriadMediaEngineCore5.NoteType.NotesTypeEnum

''' <summary>
''' A kind of note an item can have, with the name it is shown by.
''' </summary>
Public Class NoteType

    Public Enum NotesTypeEnum
        General = 0
        Presenter = 1
        Scheduling = 2
    End Enum

    Public Sub New(notesType As NotesTypeEnum, description As String)
        Me.NotesType = notesType
        Me.Description = description
    End Sub

    Public ReadOnly Property NotesType As NotesTypeEnum

    Public ReadOnly Property Description As String

    Public Overrides Function ToString() As String
        Return Description
    End Function

End Class

''' <summary>
''' A note kept with a media item: its text and its kind (General when none is given).
''' </summary>
<DataContract>
Public Class MediaNote
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(text As String, noteType As NotesTypeEnum?)
        _Text = text
        _NoteType = noteType.GetValueOrDefault()
    End Sub

    Private _Text As String
    <DataMember> Public Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            If _Text = value Then Return
            _Text = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Text"))
        End Set
    End Property

    Private _NoteType As NotesTypeEnum
    <DataMember> Public Property NoteType As NotesTypeEnum
        Get
            Return _NoteType
        End Get
        Set(value As NotesTypeEnum)
            If _NoteType = value Then Return
            _NoteType = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NoteType"))
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Text
    End Function

End Class
