Imports System.Text.RegularExpressions

''' <summary>
''' Settings shared by the whole GaldeLio.MyriadMediaEngineCore5 library.
''' </summary>
Public NotInheritable Class MediaEngCoreShared

    ''' <summary>
    ''' Who asked for an item to be played: Unknown, not stated; MediaService, the
    ''' playout service; RemoteControl, a remote control through the service; eWeb, the web
    ''' (its position notification).
    ''' </summary>
    Public Enum PlayMediaSourceEnum
        Unknown = 0
        MediaService
        RemoteControl
        eWeb
    End Enum

    ''' <summary>
    ''' The debug mode at which this library writes to the application's debug log; Off keeps it
    ''' out of the log.
    ''' </summary>
    Public Shared Property DebugMode As DebugMode = DebugMode.Off

    ''' <summary>
    ''' The library writes to the application's debug log (___BRDebug.InitDebug), so it has no
    ''' file of its own for customFilePart to name.
    ''' </summary>
    Public Shared Sub SetDebugMode(customFilePart As String, mode As DebugMode)
        DebugMode = mode
    End Sub

    ''' <summary>
    ''' The default data folder, &lt;CommonApplicationData&gt;/GaldeLio/Data; made when create is set.
    ''' </summary>
    Public Shared Function FindDataLocation(create As Boolean) As String
        Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Data")
        If create Then IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' The artist names joined in the text ("A & B", "A feat. C", "A, B and C"), in order; a
    ''' single name when none are joined.
    ''' </summary>
    Public Shared Function SmartProcessArtistNameString(text As String) As List(Of String)
        Return Regex.Split(If(text, ""), "\s*(?:[&,;/+]|\b(?:and|feat\.?|ft\.?|featuring|vs\.?|with)(?=\s))\s*", RegexOptions.IgnoreCase).
            Select(Function(s) s.Trim()).Where(Function(s) s > "").ToList()
    End Function

    Public Class ResolveActualMediaToPlayResults
        Public Property ItemToPlay As MediaItem
    End Class

    ''' <summary>
    ''' The item a list (Group) plays next: its selected related item, else its first; any other
    ''' item plays itself.
    ''' </summary>
    Public Shared Function ResolveActualMediaToPlay(item As MediaItem) As ResolveActualMediaToPlayResults
        If item.ContentType <> MediaItem.ContentTypesEnum.Group Then Return New ResolveActualMediaToPlayResults With {.ItemToPlay = item}
        Dim related = item.RelatedMediaItems
        Return New ResolveActualMediaToPlayResults With {.ItemToPlay = If(related.ElementAtOrDefault(item.SelectedRelatedMediaItemIndex), related.FirstOrDefault())}
    End Function

End Class
