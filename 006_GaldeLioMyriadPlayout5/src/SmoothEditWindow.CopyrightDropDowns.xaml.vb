Imports System.Xml.Serialization
Imports GaldeLio.Common5.Graphics
Imports DragAndDropControls.DragDropHelper
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Media
Imports GaldeLio.Common5.Data
Imports System.Net.WebRequestMethods
Imports System.Windows.Threading
Imports DevComponents.WpfRibbon
Imports System.Windows
Imports Microsoft.Win32
Imports GaldeLio.MyriadPlayout5.Tools

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow
    Implements INotifyPropertyChanged

#Region "Copyright Panel"

    ''' <summary>
    ''' Async Sub so the UI thread is free during the query. The code after the Await resumes on the
    ''' UI thread, where the Available list and Tag are updated.
    ''' </summary>
    Private Async Sub PerformerComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles PerformerComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        ' Skips the reload when the list was last fetched for this same performer value. A Nothing
        ' value never passes this check, so it reloads on every open, as does a first open while
        ' Tag is still Nothing.
        If _MediaItem.Copyright.Performer IsNot Nothing AndAlso _MediaItem.Copyright.Performer.Equals(PerformerComboBox.Tag) Then Exit Sub
        AvailablePerformers = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Performer", _MediaItem.Copyright.Performer)
        ' Tag is set only after the fetch completes, so reopening the box before then starts
        ' another fetch.
        PerformerComboBox.Tag = _MediaItem.Copyright.Performer
    End Sub

    ''' <summary>
    ''' Same cache pattern as the performer box, keyed on RecordingNumber.
    ''' </summary>
    Private Async Sub RecordingNumberComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles RecordingNumberComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        If _MediaItem.Copyright.RecordingNumber IsNot Nothing AndAlso _MediaItem.Copyright.RecordingNumber.Equals(RecordingNumberComboBox.Tag) Then Exit Sub
        AvailableRecordingNumbers = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("RecordingNumber", _MediaItem.Copyright.RecordingNumber)
        RecordingNumberComboBox.Tag = _MediaItem.Copyright.RecordingNumber
    End Sub
    ''' <summary>
    ''' Same cache pattern, keyed on ISRC. The string "ISRC" names the field passed to the database
    ''' query.
    ''' </summary>
    Private Async Sub ISRCComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles ISRCComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        If _MediaItem.Copyright.ISRC IsNot Nothing AndAlso _MediaItem.Copyright.ISRC.Equals(ISRCComboBox.Tag) Then Exit Sub
        AvailableISRCs = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("ISRC", _MediaItem.Copyright.ISRC)
        ISRCComboBox.Tag = _MediaItem.Copyright.ISRC
    End Sub
    ''' <summary>
    ''' Same cache pattern, keyed on RecordLabel.
    ''' </summary>
    Private Async Sub RecordLabelComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles RecordLabelComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        If _MediaItem.Copyright.RecordLabel IsNot Nothing AndAlso _MediaItem.Copyright.RecordLabel.Equals(RecordLabelComboBox.Tag) Then Exit Sub
        AvailableRecordLabels = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("RecordLabel", _MediaItem.Copyright.RecordLabel)
        RecordLabelComboBox.Tag = _MediaItem.Copyright.RecordLabel
    End Sub
    ''' <summary>
    ''' Same cache pattern, keyed on License.
    ''' </summary>
    Private Async Sub LicenseComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles LicenseComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        If _MediaItem.Copyright.License IsNot Nothing AndAlso _MediaItem.Copyright.License.Equals(LicenseComboBox.Tag) Then Exit Sub
        AvailableLicenses = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("License", _MediaItem.Copyright.License)
        LicenseComboBox.Tag = _MediaItem.Copyright.License
    End Sub
    ''' <summary>
    ''' Same cache pattern, keyed on Composer.
    ''' </summary>
    Private Async Sub ComposerComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles ComposerComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        If _MediaItem.Copyright.Composer IsNot Nothing AndAlso _MediaItem.Copyright.Composer.Equals(ComposerComboBox.Tag) Then Exit Sub
        AvailableComposers = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Composer", _MediaItem.Copyright.Composer)
        ComposerComboBox.Tag = _MediaItem.Copyright.Composer
    End Sub
    ''' <summary>
    ''' Same cache pattern, keyed on Lyricist.
    ''' </summary>
    Private Async Sub LyricistComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles LyricistComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        If _MediaItem.Copyright.Lyricist IsNot Nothing AndAlso _MediaItem.Copyright.Lyricist.Equals(LyricistComboBox.Tag) Then Exit Sub
        AvailableLyricists = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Lyricist", _MediaItem.Copyright.Lyricist)
        LyricistComboBox.Tag = _MediaItem.Copyright.Lyricist
    End Sub
    Private Async Sub PublisherComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles PublisherComboBox.DropDownOpened
        If _MediaItem Is Nothing OrElse _MyriadDatabase?.Media Is Nothing Then Exit Sub
        If _MediaItem.Copyright.Publisher IsNot Nothing AndAlso _MediaItem.Copyright.Publisher.Equals(PublisherComboBox.Tag) Then Exit Sub
        AvailablePublishers = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Publisher", _MediaItem.Copyright.Publisher)
        PublisherComboBox.Tag = _MediaItem.Copyright.Publisher
    End Sub

#End Region '"Copyright Panel"

End Class
