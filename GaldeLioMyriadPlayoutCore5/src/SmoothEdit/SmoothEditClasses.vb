Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports GaldeLio.MyriadPlayoutCore5.Commands

''' <summary>
''' A command area and its commands, as the media editor's commands tree lists them.
''' </summary>
Public Class SmoothEditCommandCategory
    Public Property CategoryType As AreaEnum
    Public Property Commands As List(Of CommandDetailsStructure)

    Public Overrides Function ToString() As String
        Return CategoryType.ToString
    End Function
End Class

''' <summary>
''' One of an item's custom fields as the media editor shows it: its number, caption and value.
''' </summary>
Public Class SmoothEditCustomFieldClass
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property FieldId As Integer
    Public Property Caption As String = ""

    Private _Value As String = ""
    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(value As String)
            If _Value = value Then Return
            _Value = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Value)))
        End Set
    End Property
End Class

''' <summary>
''' Opening web pages, and searching the web for an item's text.
''' </summary>
Public Module WebUtilitiesShared
    Public Const SearchUrl As String = "https://duckduckgo.com/?q="

    ''' <summary>
    ''' Searches the web for the text (an item's title, artist...).
    ''' </summary>
    Public Sub QuickTitleLookup(db As MyriadDatabaseCore5.MyriadDatabase, text As String)
        If String.IsNullOrWhiteSpace(text) Then Return
        OpenWebpage(SearchUrl & Uri.EscapeDataString(text.Trim))
    End Sub

    Public Function OpenWebpage(url As String) As Boolean
        If String.IsNullOrWhiteSpace(url) Then Return False
        Try
            Process.Start(url)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module

''' <summary>
''' The external audio editor the media editor hands items to.
''' </summary>
Public Class MediaEditorSettings
    Private Shared ReadOnly KnownEditors As String() = {"Audacity\audacity.exe", "ocenaudio\ocenaudio.exe"}

    ''' <summary>
    ''' An audio editor installed on this machine (in a Program Files folder), or "" if none is.
    ''' </summary>
    Public Shared Function FindAudioEditor() As String
        For Each folder In {Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}
            If folder = "" Then Continue For
            For Each editor In KnownEditors
                Dim file = Path.Combine(folder, editor)
                If IO.File.Exists(file) Then Return file
            Next
        Next
        Return ""
    End Function
End Class
