Imports System.ServiceModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.WPF
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports DevComponents.WpfRibbon
Imports Itenso.Windows.Controls.ListViews
Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class SmoothEditWindow
    Inherits RibbonWindow

#Region "Event Handlers"


#Region "Media Properties"

    ''' <summary>
    ''' Loads the promoter suggestions only when the drop-down opens. It reloads only when the
    ''' item's promoter differs from the value the list was last loaded for, which is kept in the
    ''' combo box's Tag. With no item or no media store, the list is left as it is.
    ''' </summary>
    Private Async Sub PromoterComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles PromoterComboBox.DropDownOpened
        If _MediaItem Is Nothing Then Exit Sub
        ' The null-conditional check stops here both when there is no database and when the
        ' database has no media store.
        If _MyriadDatabase?.Media Is Nothing Then Exit Sub

        ' A Nothing promoter never matches the Tag, so the list is read again on every opening
        ' until the field has a value.
        If _MediaItem.Copyright.Promoter IsNot Nothing AndAlso _MediaItem.Copyright.Promoter.Equals(PromoterComboBox.Tag) Then Exit Sub 'Field data has not changed. No need to re-populate the ComboBox's content.
        AvailablePromoters = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Promoter", _MediaItem.Copyright.Promoter)
        ' The Tag is written only after the awaited read returns, so it names the value that the
        ' current list was loaded with.
        PromoterComboBox.Tag = _MediaItem.Copyright.Promoter
    End Sub

    ''' <summary>
    ''' This uses the same caching as the promoter drop-down, keyed on the Address field. The read
    ''' asks for the "Address" entries and is given the current value.
    ''' </summary>
    Private Async Sub AddressComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles AddressComboBox.DropDownOpened
        If _MediaItem Is Nothing Then Exit Sub
        If _MyriadDatabase?.Media Is Nothing Then Exit Sub

        ' An unchanged address returns before any database read, so both the list and the Tag stay
        ' as they are.
        If _MediaItem.Copyright.Address IsNot Nothing AndAlso _MediaItem.Copyright.Address.Equals(AddressComboBox.Tag) Then Exit Sub 'Field data has not changed. No need to re-populate the ComboBox's content.
        AvailableAddresss = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Address", _MediaItem.Copyright.Address)
        AddressComboBox.Tag = _MediaItem.Copyright.Address
    End Sub

    ''' <summary>
    ''' The PRS field follows the same pattern, with its own Tag and list.
    ''' </summary>
    Private Async Sub PRSComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles PRSComboBox.DropDownOpened
        If _MediaItem Is Nothing Then Exit Sub
        If _MyriadDatabase?.Media Is Nothing Then Exit Sub

        If _MediaItem.Copyright.PRS IsNot Nothing AndAlso _MediaItem.Copyright.PRS.Equals(PRSComboBox.Tag) Then Exit Sub 'Field data has not changed. No need to re-populate the ComboBox's content.
        AvailablePRSs = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("PRS", _MediaItem.Copyright.PRS)
        PRSComboBox.Tag = _MediaItem.Copyright.PRS
    End Sub

    Private Async Sub CopyrightCustom1ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CopyrightCustom1ComboBox.DropDownOpened
        If _MediaItem Is Nothing Then Exit Sub
        If _MyriadDatabase?.Media Is Nothing Then Exit Sub

        If _MediaItem.Copyright.Custom1 IsNot Nothing AndAlso _MediaItem.Copyright.Custom1.Equals(CopyrightCustom1ComboBox.Tag) Then Exit Sub 'Field data has not changed. No need to re-populate the ComboBox's content.
        AvailableCopyrightCustom1s = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Custom1", _MediaItem.Copyright.Custom1)
        CopyrightCustom1ComboBox.Tag = _MediaItem.Copyright.Custom1
    End Sub

    Private Async Sub CopyrightCustom2ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CopyrightCustom2ComboBox.DropDownOpened
        If _MediaItem Is Nothing Then Exit Sub
        If _MyriadDatabase?.Media Is Nothing Then Exit Sub

        If _MediaItem.Copyright.Custom2 IsNot Nothing AndAlso _MediaItem.Copyright.Custom2.Equals(CopyrightCustom2ComboBox.Tag) Then Exit Sub 'Field data has not changed. No need to re-populate the ComboBox's content.
        AvailableCopyrightCustom2s = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Custom2", _MediaItem.Copyright.Custom2)
        CopyrightCustom2ComboBox.Tag = _MediaItem.Copyright.Custom2
    End Sub

    Private Async Sub CopyrightCustom3ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CopyrightCustom3ComboBox.DropDownOpened
        If _MediaItem Is Nothing Then Exit Sub
        If _MyriadDatabase?.Media Is Nothing Then Exit Sub

        If _MediaItem.Copyright.Custom3 IsNot Nothing AndAlso _MediaItem.Copyright.Custom3.Equals(CopyrightCustom3ComboBox.Tag) Then Exit Sub 'Field data has not changed. No need to re-populate the ComboBox's content.
        AvailableCopyrightCustom3s = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Custom3", _MediaItem.Copyright.Custom3)
        CopyrightCustom3ComboBox.Tag = _MediaItem.Copyright.Custom3
    End Sub

    ''' <summary>
    ''' Custom4 is compared only with its own Tag, so an unchanged Custom4 value skips the read even
    ''' after the other fields have been reloaded.
    ''' </summary>
    Private Async Sub CopyrightCustom4ComboBox_DropDownOpened(sender As Object, e As EventArgs) Handles CopyrightCustom4ComboBox.DropDownOpened
        If _MediaItem Is Nothing Then Exit Sub
        If _MyriadDatabase?.Media Is Nothing Then Exit Sub

        If _MediaItem.Copyright.Custom4 IsNot Nothing AndAlso _MediaItem.Copyright.Custom4.Equals(CopyrightCustom4ComboBox.Tag) Then Exit Sub 'Field data has not changed. No need to re-populate the ComboBox's content.
        AvailableCopyrightCustom4s = Await _MyriadDatabase.Media.ReadAllCopyrightFieldEntriesAsync("Custom4", _MediaItem.Copyright.Custom4)
        CopyrightCustom4ComboBox.Tag = _MediaItem.Copyright.Custom4
    End Sub

#End Region

#End Region

#Region "Public Enums"

    ''' <summary>
    ''' These are bit flags, so values combine with Or and are tested with And. For example, New Or
    ''' CoverEditor gives 5. RecordAction passes NoPrompt when it opens the full editor.
    ''' </summary>
    <Flags>
    Public Enum DetailsFlagsEnum
        None = 0
        [New] = 1
        NoPrompt = 2
        CoverEditor = 4
    End Enum

#End Region

#Region "Public Types & Properties"

    ''' <summary>
    ''' Signature for a handler that is told when a SmoothEditWindow closes; it receives the window
    ''' and its close arguments.
    ''' </summary>
    Public Delegate Sub HandleCloseDelegate(sender As SmoothEditWindow, e As SmoothEditWindow.CloseDelegateArgs)

#End Region

End Class
