' Keeps the set of screen layouts the app can show, picks one when a user logs in, and builds or
' tears down its tiles inside the main windows. Layout XML files shipped beside the assembly are
' mirrored into a local folder and loaded by ReadAllLayouts, which checks their version;
' incompatible files are moved to a timestamped archive. ProcessUserLogin chooses a layout and
' hands it to SelectLayout. SelectLayout saves the outgoing tiles' preferences, detaches those
' tiles through RemoveActiveLayoutTiles, reuses matching ones in the new layout and tears down the
' rest. Tile preferences are stored per layout file, under keys built from tile type and index,
' and the chosen layout's header is remembered per computer and component for the next login. On
' logout, ProcessUserLoggingOut only notifies tiles, while ProcessUserLoggedOut clears the user
' and tears every tile down.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports Prism.Commands

Namespace Layouts

	Public Class LayoutManager
		Implements INotifyPropertyChanged

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
		''' <summary>
		''' Raises PropertyChanged for the named property; the property setters below and
		''' SelectLayout, once all tiles are built, go through here so bindings on this manager
		''' refresh.
		''' </summary>
		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

#Region " Public Properties "

		''' <summary>
		''' Receives TrackEvent calls from LoadLayouts and SelectLayout, each carrying the current
		''' counts of app and local layouts as numeric data.
		''' </summary>
		Private _ObjectWatcher As New ObjectWatcher(Me)
		''' <summary>
		''' Used only by SelectLayoutByIndex, which queues the selection on it instead of running it
		''' on the caller's thread.
		''' </summary>
		Private ReadOnly _Dispatcher As Dispatcher
		''' <summary>
		''' Folder holding the layouts the user can select. LoadLayouts creates it, seeds it from
		''' the application folder, and puts rejected files in a sibling folder named by this path
		''' plus ".Archive", so a path ending in Layouts gets Layouts.Archive.
		''' </summary>
		Private ReadOnly _LocalLayoutsPath As String
		Public ReadOnly Property LocalLayoutsPath As String
			Get
				Return _LocalLayoutsPath
			End Get
		End Property

#End Region

#Region " User Things "

		Private ReadOnly _AppComponentName As String = "" 'this is the name (assigned to all tile preferences to idenfity the app instance (and therefore preferences) and will identify the current user's last used layout for this app instance. This has no apparent effect on the layout the user sees because they can only have a single saved layout preference, which will automatically be applied on sign-in in a way they are unaware of. It is also used for the layout manager locations

		''' <summary>
		''' Key into the user's SelectedLayoutNames map: the machine name and the component name
		''' joined by a dot, so PC1 with component Main gives "PC1.Main". ProcessUserLogin reads the
		''' preferred layout with this key and SelectLayout writes it, so each machine and component
		''' keeps its own choice.
		''' </summary>
		Private Function GetComputerComponentString() As String
			Return My.Computer.Name & "." & _AppComponentName
		End Function

		Private _CurrentUser As MyriadUser
		''' <summary>
		''' The setter stores and notifies whenever the stored user is Nothing, even if the new
		''' value is also Nothing; otherwise it does so only when Equals reports a different user.
		''' The other settable properties here follow the same pattern.
		''' </summary>
		Public Property CurrentUser As MyriadUser
			Get
				Return _CurrentUser
			End Get
			Private Set(ByVal value As MyriadUser)
				If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
					_CurrentUser = value
					NotifyPropertyChanged("CurrentUser")
				End If
			End Set
		End Property
		''' <summary>
		''' Sets the user, rescans the layout folders and, if any local layouts loaded, selects one.
		''' It then pushes the user into every tile of the active layout. The order of choice is:
		''' the saved name for this computer and component, an exact aspect-ratio match, the 16:9
		''' and 21:9 substitutes, a layout with Unknown ratio, and finally the first local layout. A
		''' Nothing user skips the selection but still reaches the tile loop.
		''' </summary>
		Public Sub ProcessUserLogin(ByVal newUser As MyriadUser)
			Me.CurrentUser = newUser

			If Not _CurrentUser Is Nothing Then
				LoadLayouts()
				If _AllLocalLayoutInfos.Count > 0 Then
					'select the preferred layout if set
					Dim preferredLayoutName As String = ""
					Dim suggestedLayoutAspectRatio As PlayoutCoreShared.ScreenAspectRatioEnum = PlayoutCoreShared.ScreenAspectRatioEnum.Unknown
					If Not _CurrentUser.Preferences Is Nothing Then
						With _CurrentUser.Preferences.Layout
							' The saved value is a layout Header (see SelectLayout), so it is
							' compared with Header, not with the file name. A missing key leaves
							' the name empty and skips the lookup by name.
							preferredLayoutName = If(.SelectedLayoutNames.ContainsKey(GetComputerComponentString()), .SelectedLayoutNames(GetComputerComponentString()), "")
						End With
					End If
					Dim li As LayoutInfo = Nothing
					' Matching uses case-sensitive String.Equals on the header. If the saved
					' layout has since been archived or deleted, li stays Nothing and the
					' aspect-ratio fallbacks below run.
					If preferredLayoutName > "" Then
						'we have a preferred layout by name, select that if found, otherwise select 
						li = _AllLocalLayoutInfos.FirstOrDefault(Function(l As LayoutInfo) l.Header.Equals(preferredLayoutName))
					End If
					' The system ratio is worked out from the first screen number and screen count
					' settled in the constructor.
					If li Is Nothing Then
						'go find the best match on aspect ratio
						suggestedLayoutAspectRatio = PlayoutCoreShared.GetSystemAspectRatio(FirstScreenNumber, NumberScreens)
						' First tries a layout whose SuggestedAspectRatio equals the detected
						' value exactly.
						If li Is Nothing Then
							'look for a layout that exactly matches our aspect ratio (like non 16:9ish layouts)
							li = _AllLocalLayoutInfos.Where(Function(l) (l.SuggestedAspectRatio = suggestedLayoutAspectRatio)).FirstOrDefault
						End If
						' The enum is treated as flags. If the detected ratio has the 1080 bit,
						' this looks for a layout whose ratio is the same value with that bit
						' replaced by the 1440 bit. For a detected value R the target is (R Or
						' 1440) And Not 1080, so a 1080 screen can use a layout made for 1440.
						If li Is Nothing AndAlso (suggestedLayoutAspectRatio And PlayoutCoreShared.ScreenAspectRatioEnum._16_9_Landscape_1080) Then
							'stupid version of 2 layouts to make exact aspect ratios - hide this by just showing any other 16:9 layout
							li = _AllLocalLayoutInfos.Where(Function(l) l.SuggestedAspectRatio = ((suggestedLayoutAspectRatio Or PlayoutCoreShared.ScreenAspectRatioEnum._16_9_Landscape_1440) And Not PlayoutCoreShared.ScreenAspectRatioEnum._16_9_Landscape_1080)).FirstOrDefault
						End If
						' Likewise, when the 21:9 bit is set, this looks for a layout whose ratio
						' is the detected value with that bit cleared.
						If li Is Nothing AndAlso (suggestedLayoutAspectRatio And PlayoutCoreShared.ScreenAspectRatioEnum._21_9_Landscape) Then
							'stupid version of 2 layouts to make 21:9 aspect ratios
							li = _AllLocalLayoutInfos.Where(Function(l) l.SuggestedAspectRatio = (suggestedLayoutAspectRatio And Not PlayoutCoreShared.ScreenAspectRatioEnum._21_9_Landscape)).FirstOrDefault
						End If
					End If
					' Layouts marked Unknown serve as a generic match for any screen.
					If li Is Nothing Then
						'no matching profile found - look for generic layout
						li = _AllLocalLayoutInfos.Where(Function(l As LayoutInfo) l.SuggestedAspectRatio = PlayoutCoreShared.ScreenAspectRatioEnum.Unknown).FirstOrDefault
					End If

					If li Is Nothing Then
						'no generic layout found, fallback to first local one
						li = _AllLocalLayoutInfos.FirstOrDefault
					End If
					' SelectLayout also requires a current user, which was set at the top of this
					' method.
					If li Is Nothing = False Then
						SelectLayout(li)
					End If
				End If
			End If

			'add the new user to any tiles that need it
			If Not _ActiveLayout Is Nothing Then
				' Runs after SelectLayout, so these are the newly built tiles; tiles without a
				' view are skipped.
				_ActiveLayout.AllTiles.ForEach(Sub(v) If Not v Is Nothing AndAlso Not v.View Is Nothing Then v.View.CurrentUser = _CurrentUser)
			End If

		End Sub
		''' <summary>
		''' Only tells each tile view that the user is leaving. Nothing is removed or saved here;
		''' that is left to ProcessUserLoggedOut.
		''' </summary>
		Public Sub ProcessUserLoggingOut(ByVal loggingOutUser As MyriadUser)
			If Not _ActiveLayout Is Nothing Then
				With _ActiveLayout
					For Each s In .Screens
						For Each c In s.Containers
							For Each t In c.Tiles
								If Not t.View Is Nothing Then t.View.ProcessUserLoggingOut()
							Next
						Next
					Next
				End With
			End If
		End Sub
		''' <summary>
		''' The order matters. The user is cleared from the tiles, then the tiles are detached and
		''' collected, then ActiveLayout is replaced by an empty Layout, and only after that are the
		''' views torn down. CurrentUser is cleared last. Tile preferences are not written here.
		''' </summary>
		Public Sub ProcessUserLoggedOut()

			'remove the current user from any tiles that need it
			If Not _ActiveLayout Is Nothing Then
				_ActiveLayout.AllTiles.ForEach(Sub(v) If Not v.View Is Nothing Then v.View.CurrentUser = Nothing)
			End If

			'remove the current layout tiles
			Dim removedTiles = RemoveActiveLayoutTiles()

			'create a new empty Layout
			ActiveLayout = New Layout

			' RemoveActiveLayoutTiles returns Nothing when there was no active layout or the
			' removal failed, hence the check.
			If Not removedTiles Is Nothing Then
				removedTiles.ForEach(Sub(v As IViewTile) If Not v Is Nothing Then My.Application.TeardownViewTile(v))
			End If
			If Not My.Application.ActiveTiles Is Nothing Then
				' ToList takes a snapshot, so the loop runs over a fixed list even if
				' TeardownViewTile changes ActiveTiles.
				My.Application.ActiveTiles.ToList.ForEach(Sub(v As IViewTile) If Not v Is Nothing Then My.Application.TeardownViewTile(v))
			End If
			CurrentUser = Nothing
		End Sub

		''' <summary>
		''' Collects preferences from each tile that implements IViewTilePreferences. The key is the
		''' runtime type name plus the tile's position among tiles of exactly that type in
		''' activeTiles. For [MediaGridView A, ClockView B, MediaGridView C], all implementing it,
		''' the keys are MediaGridView.0, ClockView.0 and MediaGridView.1, the same form
		''' SelectLayout looks up when a layout is rebuilt.
		''' </summary>
		Friend Function GetAllCurrentTilePreferences(ByVal activeTiles As List(Of IViewTile)) As TilePreferencesDictionary
			Dim result As New TilePreferencesDictionary
			For Each vTile In activeTiles
				If TypeOf vTile Is IViewTilePreferences Then
					'this key combines the type name and the index of that tile amoungst all active tiles listed in tile ID ordera (ie the order in the current layout XML)
					Dim t As Type = vTile.GetType
					' GetType Is t compares exact runtime types, so a subclass is counted
					' separately from its base class.
					Dim strKey As String = TypeName(vTile) & "." & ToInvariantString((From p In activeTiles Where p.GetType Is t Select p).ToList.IndexOf(vTile))
					result.Add(strKey, DirectCast(vTile, IViewTilePreferences).TilePreferences)
				End If
			Next
			Return result
		End Function
		''' <summary>
		''' Returns Nothing when either argument is blank. Otherwise it returns whatever
		''' DesktopAppShared.ReadUserTilePreferences gives for TilePreferences.&lt;title&gt;.xml in
		''' the base directory. SelectLayout substitutes an empty dictionary when the result is
		''' Nothing.
		''' </summary>
		Friend Function ReadUserTilePreferencesForLayout(ByVal prefsBaseDirectory As String, ByVal layoutFileTitle As String) As TilePreferencesDictionary
			Const methodName As String = "ReadUserTilePreferencesForLayout"
			EnterMethod2(DebugMode.Normal, "", methodName)

			If String.IsNullOrWhiteSpace(prefsBaseDirectory) Then
				ExitMethod2(DebugMode.Normal, "No Base Directory", methodName)
				Return Nothing
			End If
			If String.IsNullOrWhiteSpace(layoutFileTitle) Then
				ExitMethod2(DebugMode.Normal, "No layout Name", methodName)
				Return Nothing
			End If

			' A layout file named Studio.xml gives the title Studio and the file
			' TilePreferences.Studio.xml. WriteUserTilePreferencesForLayout builds the same name,
			' so reads and writes pair up per layout file.
			Dim FileNamePath As String = Path.Combine(prefsBaseDirectory, String.Format("TilePreferences.{0}.xml", layoutFileTitle))
			Append(String.Format("filename: '{0}'", FileNamePath))
			Dim result = DesktopAppShared.ReadUserTilePreferences(FileNamePath)

			ExitMethod2(DebugMode.Normal, "", methodName)
			Return result
		End Function
		''' <summary>
		''' Saves the preferences of the currently active tiles under the active layout's file
		''' title. SelectLayout calls this before replacing ActiveLayout, so the title used is still
		''' the outgoing layout's.
		''' </summary>
		Public Sub WriteUserTilePreferences()
			If Not ActiveLayout Is Nothing AndAlso Not CurrentUser Is Nothing Then

				Dim tilePreferences As TilePreferencesDictionary = GetAllCurrentTilePreferences(My.Application.ActiveTiles)
				With _CurrentUser.Preferences
					WriteUserTilePreferencesForLayout(.BaseDirectory, IO.Path.GetFileNameWithoutExtension(_ActiveLayout.Filename), tilePreferences, False)
				End With

			End If
		End Sub
		''' <summary>
		''' Returns False without writing if the directory or title is blank or the dictionary is
		''' Nothing. Otherwise it returns the result of DesktopAppShared.WriteUserTilePreferences,
		''' with silentMode passed through.
		''' </summary>
		Friend Function WriteUserTilePreferencesForLayout(ByVal prefsBaseDirectory As String, ByVal layoutFileTitle As String, ByVal tilePreferences As TilePreferencesDictionary, ByVal silentMode As Boolean) As Boolean
			Const methodName As String = "WriteUserTilePreferencesForLayout"
			EnterMethod2(DebugMode.Normal, "", methodName)

			If String.IsNullOrWhiteSpace(prefsBaseDirectory) Then
				ExitMethod2(DebugMode.Normal, "No Base Directory", methodName)
				Return False
			End If
			If String.IsNullOrWhiteSpace(layoutFileTitle) Then
				ExitMethod2(DebugMode.Normal, "No layout Name", methodName)
				Return False
			End If
			If tilePreferences Is Nothing Then
				ExitMethod2(DebugMode.Normal, "No Preferences", methodName)
				Return False
			End If


			Dim result = DesktopAppShared.WriteUserTilePreferences(Path.Combine(prefsBaseDirectory, String.Format("TilePreferences.{0}", layoutFileTitle)) & ".xml", tilePreferences, silentMode)

			ExitMethod2(DebugMode.Normal, "result:" & result.ToString, methodName)
			Return result
		End Function

		Private _MyriadDatabaseBasic As MyriadDatabaseBase
		''' <summary>
		''' SelectLayout passes this to SetupViewTile for each newly created tile; changing it does
		''' not touch tiles that are already built.
		''' </summary>
		Public Property MyriadDatabaseBasic As MyriadDatabaseBase
			Get
				Return _MyriadDatabaseBasic
			End Get
			Set(value As MyriadDatabaseBase)
				If _MyriadDatabaseBasic Is Nothing OrElse Not _MyriadDatabaseBasic.Equals(value) Then
					_MyriadDatabaseBasic = value
					NotifyPropertyChanged("MyriadDatabaseBasic")
				End If
			End Set
		End Property

#End Region

#Region " Layouts available "

		''' <summary>
		''' Layouts in the local folder that passed ReadAllLayouts. These are the candidates for
		''' login selection, SelectLayoutByIndex and forced names. LoadLayouts clears and refills
		''' the collection, and because it is an ObservableCollection, bound lists follow it.
		''' </summary>
		Private _AllLocalLayoutInfos As New ObservableCollection(Of LayoutInfo)
		Public ReadOnly Property AllLocalLayoutInfos As ObservableCollection(Of LayoutInfo)
			Get
				Return _AllLocalLayoutInfos
			End Get
		End Property
		''' <summary>
		''' Layouts shipped in the Layouts folder beside the executing assembly. They are used to
		''' reseed an empty local folder and as the source for InstallAppLayout.
		''' </summary>
		Private _AllAppLayoutInfos As New ObservableCollection(Of LayoutInfo)
		Public ReadOnly Property AllAppLayoutInfos As ObservableCollection(Of LayoutInfo)
			Get
				Return _AllAppLayoutInfos
			End Get
		End Property

		''' <summary>
		''' When this is non-empty, SelectLayout ignores the requested layout and picks the local
		''' one whose file name without extension equals this value. SelectLayoutByIndex then
		''' refuses, and the choice is not saved as the user's preference.
		''' </summary>
		Private _ForceLayoutName As String
		Public Property ForceLayoutName As String
			Get
				Return _ForceLayoutName
			End Get
			Set(value As String)
				If _ForceLayoutName Is Nothing OrElse Not _ForceLayoutName.Equals(value) Then
					_ForceLayoutName = value
					NotifyPropertyChanged("ForceLayoutName")
				End If
			End Set
		End Property

		''' <summary>
		''' A Prism DelegateCommand, so the UI can trigger a rescan of both folders.
		''' </summary>
		Private _LoadLayoutsCommand As New DelegateCommand(AddressOf LoadLayouts)
		Public ReadOnly Property LoadLayoutsCommand As DelegateCommand
			Get
				Return _LoadLayoutsCommand
			End Get
		End Property
		''' <summary>
		''' Rebuilds both layout lists. It makes sure the local and archive folders exist, reads the
		''' app layouts and refreshes schema files into the local folder. It then reads the local
		''' folder, archiving rejected files and reseeding from the app folder when nothing usable
		''' is found. If either folder cannot be created it returns early, and because both lists
		''' were cleared first, they stay empty.
		''' </summary>
		Private Sub LoadLayouts()
			Using New WaitCursor
				EnterMethod()

				AllLocalLayoutInfos.Clear()
				AllAppLayoutInfos.Clear()

				Append(String.Format("LocalLayoutsPath: '{0}'", _LocalLayoutsPath))
				If Not CreateDirectory(_LocalLayoutsPath, False) Then
					ExitMethod("Failed to localLayoutsPath create directory")
					Return
				End If
				Dim localLayoutsArchivePath As String = _LocalLayoutsPath & ".Archive"
				Append(String.Format("LocalLayoutsArchivePath: '{0}'", localLayoutsArchivePath))
				If Not CreateDirectory(localLayoutsArchivePath, False) Then
					ExitMethod("Failed to create localLayoutsArchivePath directory")
					Return
				End If

				' App layouts come from the Layouts subfolder of the directory holding this
				' assembly; ReadAllLayouts applies the same load and version checks to them as to
				' local ones.
				Dim appLayoutsPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & "\Layouts"
				Dim infos As List(Of LayoutInfo) = ReadAllLayouts(appLayoutsPath).Layouts
				If Not infos Is Nothing AndAlso infos.Count > 0 Then AllAppLayoutInfos.AddRange(infos)
				' Schema files are copied when they are missing locally or when the app copy has a
				' later write time. A failed copy is ignored and the next file is tried.
				Dim x As String() = Directory.GetFiles(appLayoutsPath, "*.xsd")
				For Each s In x
					Try

						Dim appFileInfo As New FileInfo(s)
						Dim localFilePath As String = Path.Combine(_LocalLayoutsPath, appFileInfo.Name)
						Dim localFileInfo As New FileInfo(localFilePath)
						If localFileInfo.Exists Then
							' For example, an app schema written today replaces a local one
							' written yesterday, but a newer local copy is left alone.
							If appFileInfo.LastWriteTime > localFileInfo.LastWriteTime Then appFileInfo.CopyTo(localFilePath, True)
						Else
							appFileInfo.CopyTo(localFilePath, True)
						End If

					Catch ex As Exception
					End Try
				Next

				' This repeats until at least one local layout loads. When a pass loads none, the
				' application layouts are copied in once and the folder is read again through
				' Continue Do.
				Dim appLayoutsCopied As Boolean = False
				' Besides layouts loading, there are three ways out: a failure to create the
				' archive subfolder returns, a Nothing result from ReadAllLayouts exits, and a
				' second empty pass exits with the local list empty.
				Do While AllLocalLayoutInfos.Count <= 0
					Dim localFilesr As ReadAllLayoutsResults = ReadAllLayouts(_LocalLayoutsPath)
					If Not localFilesr Is Nothing Then
						'archive any failed to load layouts
						Dim currentLocalLayoutsArchivePath As String = ""
						For Each f In localFilesr.RejectedFiles
							If String.IsNullOrWhiteSpace(currentLocalLayoutsArchivePath) Then
								' There is one archive subfolder per pass, created only when the
								' first rejected file is met and named after the current time.
								' Hyphens stand in for colons because colons are not allowed in
								' Windows file names.
								currentLocalLayoutsArchivePath = localLayoutsArchivePath & "\" & DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss")
								If Not CreateDirectory(currentLocalLayoutsArchivePath, False) Then
									ExitMethod("Failed to create currentLocalLayoutsArchivePath directory")
									Return
								End If
							End If
							Dim archiveFilePath As String = currentLocalLayoutsArchivePath & "\" & IO.Path.GetFileName(f)
							Try
								' RejectedFiles holds bare file names, so the source path is
								' rebuilt from the local folder. A failed move leaves the file in
								' place, and it is rejected again on the next scan.
								File.Move(_LocalLayoutsPath & "\" & f, archiveFilePath)
							Catch ex As Exception
								'never mind
							End Try
						Next

						' An empty result means no local layout was usable, and any rejects are
						' reported with a note that the defaults will be reinstalled. If the app
						' layouts were already copied in on an earlier pass, the loop gives up
						' instead.
						If localFilesr.Layouts.Count = 0 Then
							If appLayoutsCopied Then Exit Do
							appLayoutsCopied = True
							If localFilesr.RejectedFiles.Count > 0 Then
								MessageBox.Show(String.Format("The following Layouts were not compatible with this version of Myriad and have been moved to '{0}'", localLayoutsArchivePath) & vbLf & vbLf & String.Join(vbCrLf, localFilesr.RejectedFiles.ToArray) & vbLf & vbLf & "The default Myriad Layouts will now be re-installed", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
							End If

							'no local files, go and copy them from our app location (overwriting any that are there)
							Append(String.Format("No local files found, copying any found in app.path '{0}'", appLayoutsPath))
							For Each li In AllAppLayoutInfos
								Try
									' The two-argument File.Copy raises if the target already
									' exists; that error is swallowed and the next file is tried.
									File.Copy(li.Filename, _LocalLayoutsPath & "\" & Path.GetFileName(li.Filename))
								Catch ex As Exception
									'whatevs
								End Try
							Next
							Continue Do
						End If

						' Reached only when at least one layout loaded, so this notice leaves out
						' the reinstall sentence.
						If localFilesr.RejectedFiles.Count > 0 Then
							MessageBox.Show(String.Format("The following Layouts were not compatible with this version of Myriad and have been moved to '{0}'", localLayoutsArchivePath) & vbLf & vbLf & String.Join(vbCrLf, localFilesr.RejectedFiles.ToArray), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
						End If

						' Adding any layouts makes Count positive, which ends the loop.
						AllLocalLayoutInfos.AddRange(localFilesr.Layouts)
					Else
						Exit Do
					End If
				Loop

				Dim data As New Dictionary(Of String, Double) : data("appLayoutInfosCount") = _AllAppLayoutInfos.Count : data("localLayoutInfosCount") = _AllLocalLayoutInfos.Count
				_ObjectWatcher.TrackEvent("LoadLayouts", Nothing, data)
				ExitMethod("Success")
			End Using
		End Sub
		''' <summary>
		''' A file is accepted only if Layout.LoadFromFile returns True and its Version is at least
		''' LAYOUT_MIN_VALID_VERSION. Accepted files become LayoutInfo entries; the rest are listed
		''' by file name. Any exception, such as a missing folder, is reported and makes the result
		''' Nothing rather than a partial list.
		''' </summary>
		Private Function ReadAllLayouts(ByVal layoutsPath As String) As ReadAllLayoutsResults
			Dim Results As New ReadAllLayoutsResults
			Try
				' Only *.xml files are read, so the schema files copied beside them are never
				' treated as layouts.
				Dim s = New List(Of String)(Directory.GetFiles(layoutsPath, "*.xml")).ToArray
				For Each file In s
					Dim failed As Boolean = False
					Dim l As New Layout
					If l.LoadFromFile(file, True, True) Then
						If l.Version >= LAYOUT_MIN_VALID_VERSION Then
							Dim info As New LayoutInfo
							' Every entry is tagged Local, including those read from the
							' application folder.
							info.Header = l.Header : info.Filename = file : info.LayoutType = LayoutInfo.LayoutTypeEnum.Local : info.SuggestedAspectRatio = l.SuggestedAspectRatio
							Results.Layouts.Add(info)
						Else
							failed = True
						End If
					Else
						failed = True
					End If
					If failed Then Results.RejectedFiles.Add(Path.GetFileName(file))
				Next
				Return Results
			Catch ex As Exception
				ReportError(String.Format("reading the Layout Files from '{0}', check the folder exists and that have you have enough free disk space", layoutsPath), ex, False)
				Return Nothing
			End Try
		End Function
		''' <summary>
		''' Layouts holds the accepted entries. RejectedFiles holds file names without a directory,
		''' which LoadLayouts joins back onto the local path when archiving.
		''' </summary>
		Private Class ReadAllLayoutsResults
			Public ReadOnly Layouts As New List(Of LayoutInfo)
			Public ReadOnly RejectedFiles As New List(Of String)
		End Class

		''' <summary>
		''' A layout at version 4.9 is rejected; 5.0 and above are accepted.
		''' </summary>
		Friend Const LAYOUT_MIN_VALID_VERSION As Single = 5.0F

		Public Property InstallAppLayoutCommand As New DelegateCommand(Of LayoutInfo)(AddressOf InstallAppLayout)
		''' <summary>
		''' Copies an app layout into the local folder, asking first if a file of that name already
		''' exists, with No as the default answer. After copying it rescans and selects the new copy
		''' by its full path. If the copy is rejected on load, the lookup gives Nothing and
		''' SelectLayout returns without changing anything. A failed delete is reported, but the
		''' copy is still attempted.
		''' </summary>
		Private Sub InstallAppLayout(ByVal info As LayoutInfo)
			If info Is Nothing Then Exit Sub
			With info
				Dim newFilePath As String = _LocalLayoutsPath & "\" & Path.GetFileName(.Filename)
				If File.Exists(newFilePath) Then
					If MessageBox.Show(String.Format("There is already a layout with the filename '{0}', are you sure you want to overwrite it?", Path.GetFileName(.Filename)), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
					Try
						File.Delete(newFilePath)
					Catch ex As Exception
						ReportError(String.Format("deleting the existing layout file  '{0}'", newFilePath), ex, False)
					End Try
				End If
				Try
					File.Copy(.Filename, newFilePath)
					LoadLayouts()
					SelectLayout(_AllLocalLayoutInfos.FirstOrDefault(Function(l) l.Filename = newFilePath))
				Catch ex As Exception
					ReportError(String.Format("copying the layout file  '{0}' to '{1}'", .Filename, newFilePath), ex, False)
				End Try
			End With
		End Sub

		Private _ActiveLayout As Layout
		''' <summary>
		''' The setter notifies on change; SelectLayout raises the notification again once the tiles
		''' are built.
		''' </summary>
		Public Property ActiveLayout As Layout
			Get
				Return _ActiveLayout
			End Get
			Set(value As Layout)
				If _ActiveLayout Is Nothing OrElse Not _ActiveLayout.Equals(value) Then
					_ActiveLayout = value
					NotifyPropertyChanged("ActiveLayout")
				End If
			End Set
		End Property

		''' <summary>
		''' Checks the index against the current local list and ForceLayoutName, then queues
		''' SelectLayout on the dispatcher and returns at once. True means the request was queued,
		''' not that a layout was selected; SelectLayout's own checks, such as needing a current
		''' user, run later. With 3 local layouts, indexes 0 to 2 are accepted and 3 returns False.
		''' </summary>
		Public Function SelectLayoutByIndex(ByVal index As Integer) As Boolean
			If index < 0 Or index >= AllLocalLayoutInfos.Count Then Return False
			If _ForceLayoutName > "" Then Return False

			_Dispatcher.BeginInvoke(Function()
										SelectLayout(AllLocalLayoutInfos(index))
										Return True
									End Function)

			Return True

		End Function

		Public Property SelectLayoutCommand As New DelegateCommand(Of LayoutInfo)(AddressOf SelectLayout)
		''' <summary>
		''' Replaces the active layout with the one in info. The steps run in this order: suspend
		''' the old tiles, save their preferences, detach them for reuse, load the new file, read
		''' its preferences, and build screens, containers and tiles for each main window. After
		''' that it tears down the unused old tiles, remembers the choice and notifies. It needs a
		''' current user and a non-Nothing info.
		''' </summary>
		Friend Sub SelectLayout(ByVal info As LayoutInfo)

			EnterMethod()
			If CurrentUser Is Nothing Then
				ExitMethod("No current user object") : Return
			End If
			If info Is Nothing Then
				ExitMethod("No layoutInfo object") : Return
			End If

			Dim tags As New Dictionary(Of String, String) : tags("layoutType") = info.LayoutType.ToString
			Dim data As New Dictionary(Of String, Double) : data("appLayoutInfosCount") = _AllAppLayoutInfos.Count : data("localLayoutInfosCount") = _AllLocalLayoutInfos.Count
			_ObjectWatcher.TrackEvent("SelectLayout", tags, data)

			Append(String.Format("Layoutinfo: '{0}'", info.ToString))

			If _ForceLayoutName > "" Then
				Append(String.Format("Forcing layout  '{0}'", _ForceLayoutName))
				' The match is on file name without extension and is case-sensitive; a force name
				' of Studio matches a file named Studio.xml. If nothing matches, the method
				' returns before anything is removed, so the old layout stays.
				info = _AllLocalLayoutInfos.FirstOrDefault(Function(l As LayoutInfo) Path.GetFileNameWithoutExtension(l.Filename).Equals(_ForceLayoutName))
				If info Is Nothing Then
					ExitMethod(String.Format("Failed to find forced layout {0} to override with", _ForceLayoutName))
					Return
				End If
			End If

			Using New WaitCursor 'this can take a while to create all the tiles (60 seconds plus, in debug)

				Dim removedTiles As New List(Of IViewTile)
				' Skipped on the first selection, which leaves removedTiles empty so every tile is
				' created new. Preferences must be saved before RemoveActiveLayoutTiles clears the
				' tile views and while ActiveLayout still names the outgoing file.
				If Not _ActiveLayout Is Nothing Then

					'block the addition of log items (particularly those caused by tile restarts) to each tile while the tiles are being torn down
					For Each t In My.Application.ActiveTiles : t.ProcessUserLoggingOut() : Next

					'persist the existing tile preferences
					WriteUserTilePreferences()

					'remove the current layout		
					removedTiles = RemoveActiveLayoutTiles()
				End If

				'load in the layout
				Append("Loading new layout")
				Dim newLayout As New Layout
				newLayout.LoadFromFile(info.Filename, False, False)
				' Setting ActiveLayout here raises the first change notification, while the layout
				' still has no views.
				ActiveLayout = newLayout

				'read the preferences for the new layout
				Dim prefs As TilePreferencesDictionary = Nothing
				' Preferences are keyed by the new layout's file title. A Nothing result becomes
				' an empty dictionary, in which case each preference tile later gets
				' ResetPreferences.
				If Not _CurrentUser Is Nothing AndAlso _CurrentUser.Preferences.BaseDirectory > "" Then
					With _CurrentUser.Preferences
						prefs = ReadUserTilePreferencesForLayout(.BaseDirectory, IO.Path.GetFileNameWithoutExtension(info.Filename))
					End With
				End If
				If prefs Is Nothing Then prefs = New TilePreferencesDictionary

				With _ActiveLayout

					'apply the layout to each main screen
					'based on their number (so the order of PadScreen.AllFormats and EpwScreen.AllFormats is important!)
					For i = 0 To My.Application.AllMainWindows.Count - 1
						Append(String.Format("Setting up screen {0}", i))
						' Screens pair with main windows by index. With 2 windows and a 3-screen
						' layout, screens 0 and 1 are built and screen 2 is ignored; with 3
						' windows and a 2-screen layout, the third window gets nothing.
						If i < .Screens.Count Then

							Dim w As IMainWindowBasic = My.Application.AllMainWindows(i)

							'setup the screen
							With .Screens(i)

								'this is our magic container that will become the new layout
								Dim contentPanel As Panel = w.ContainingPanel
								' The window's panel becomes the screen's view;
								' RemoveActiveLayoutTiles later takes the container views back out
								' of it.
								.View = contentPanel
								If TypeOf contentPanel Is Grid Then
									Dim contentGrid As Grid = DirectCast(contentPanel, Grid)
									'add row and column definitions
									contentGrid.RowDefinitions.Clear()
									' A new RowDefinition or ColumnDefinition defaults to star
									' sizing, so TotalRows 3 gives three equal rows. The
									' definitions are cleared first because the same panel is
									' reused by each layout.
									For j = 1 To .TotalRows : contentGrid.RowDefinitions.Add(New RowDefinition) : Next
									contentGrid.ColumnDefinitions.Clear()
									For j = 1 To .TotalColumns : contentGrid.ColumnDefinitions.Add(New ColumnDefinition) : Next
								End If

								'create all the containers
								For Each c In .Containers
									With c

										'create a provisional view for the container
										Dim v As FrameworkElement = Nothing
										' Tab containers get the styled TabControl and can hold
										' several tiles; any other container type gets a
										' ContentControl that shows one tile.
										Select Case .Type
											Case Layout.LayoutScreen.Container.ContainerTypeEnum.TabControl
												v = New TabControl
												v.SetResourceReference(FrameworkElement.StyleProperty, "MainWindowTabControlStyle")
											Case Else
												v = New ContentControl
										End Select
										v.Margin = New Thickness(2)
										.View = v
										contentPanel.Children.Add(.View)
										Try
											' These attached Grid positions come from the layout.
											' An invalid value is reported and the container keeps
											' the default position.
											Grid.SetRow(.View, .Position.Row)
											Grid.SetRowSpan(.View, .Position.RowSpan)
											Grid.SetColumn(.View, .Position.Column)
											Grid.SetColumnSpan(.View, .Position.ColumnSpan)
										Catch ex As Exception
											ReportError(String.Format("loading the position information for '{0}'", .View.ToString), ex, False)
										End Try


										'create the tiles

										For Each t In c.Tiles
											With t

												Dim newView As IViewTile = Nothing 'this is the new view for the tile
												Dim containerAllowsFocus As Boolean = True
												' A tile's station defaults to the first active
												' station, or -1 if there is none; a tile's own
												' LockToStationId can override it further down.
												Dim restoreStationId As Integer = -1
												If My.Application.ActiveStations.Values.FirstOrDefault IsNot Nothing Then restoreStationId = My.Application.ActiveStations.Values.FirstOrDefault.StationInfo.StationId
												Dim needSetupTile As Boolean = False

												Append(String.Format("Adding Tile '{0}'", t.Type))
												' Each known type first takes a detached view of the
												' same class from removedTiles. It removes that view
												' from the list so it is neither reused twice nor
												' torn down later. Only when none exists is a new
												' view created and needSetupTile set. Types gated on
												' AllowedFeatures leave newView as Nothing when the
												' feature is off.
												Select Case t.Type
													Case "MediaGridView"
														If My.Application.AllowedFeatures.Database Then
															newView = removedTiles.Where(Function(p) TypeOf p Is MediaGridView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New MediaGridView
																needSetupTile = True
															End If
														End If
													Case "MediaBrowserView"
														If My.Application.AllowedFeatures.Database Then
															newView = removedTiles.Where(Function(p) TypeOf p Is MediaBrowserView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New MediaBrowserView
																needSetupTile = True
															End If
														End If
													Case "MediaLibraryView"
														If My.Application.AllowedFeatures.Database Then
															newView = removedTiles.Where(Function(p) TypeOf p Is MediaLibraryView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New MediaLibraryView
																needSetupTile = True
															End If
														End If
													Case "ClockView"
														' Display-only tile types clear
														' containerAllowsFocus, so they get the
														' non-focusable tile style further down.
														containerAllowsFocus = False
														newView = removedTiles.Where(Function(p) TypeOf p Is ClockView).FirstOrDefault
														If Not newView Is Nothing Then
															removedTiles.Remove(newView)
														Else
															newView = New ClockView
															needSetupTile = True
														End If
													Case "SmartDisplayView"
														containerAllowsFocus = False
														newView = removedTiles.Where(Function(p) TypeOf p Is SmartDisplayView).FirstOrDefault
														If Not newView Is Nothing Then
															removedTiles.Remove(newView)
														Else
															newView = New SmartDisplayView
															needSetupTile = True
														End If
													Case "SimpleMixerView"
														containerAllowsFocus = False
														newView = removedTiles.Where(Function(p) TypeOf p Is SimpleMixerView).FirstOrDefault
														If Not newView Is Nothing Then
															removedTiles.Remove(newView)
														Else
															newView = New SimpleMixerView
															needSetupTile = True
														End If
													Case "FavouritesSetView"
														If My.Application.AllowedFeatures.Database Then
															containerAllowsFocus = False
															Dim newViewFavouritesSetView As IViewTile = removedTiles.Where(Function(p) TypeOf p Is FavouritesSetView).FirstOrDefault
															If Not newViewFavouritesSetView Is Nothing Then
																removedTiles.Remove(newViewFavouritesSetView)
															Else
																newViewFavouritesSetView = New FavouritesSetView
																needSetupTile = True
															End If
															newView = newViewFavouritesSetView
														End If
													Case "HtmlView"
														containerAllowsFocus = False
														Dim newViewHtmlView As IViewTile = removedTiles.Where(Function(p) TypeOf p Is HtmlView).FirstOrDefault
														If Not newViewHtmlView Is Nothing Then
															removedTiles.Remove(newViewHtmlView)
														Else
															newViewHtmlView = New HtmlView
															needSetupTile = True
														End If
														newView = newViewHtmlView
													Case "QuickRecorderView"
														If My.Application.AllowedFeatures.Database Then
															containerAllowsFocus = True
															newView = removedTiles.Where(Function(p) TypeOf p Is QuickRecorderView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New QuickRecorderView
																needSetupTile = True
															End If
														End If
													Case "AudioMonitorView"
														containerAllowsFocus = False
														newView = removedTiles.Where(Function(p) TypeOf p Is AudioMonitorView).FirstOrDefault
														If Not newView Is Nothing Then
															removedTiles.Remove(newView)
														Else
															newView = New AudioMonitorView
															needSetupTile = True
														End If
													Case "PadView"
														If My.Application.AllowedFeatures.Database Then
															Dim newViewPadView As IViewTile = removedTiles.Where(Function(p) TypeOf p Is PadView).FirstOrDefault
															If Not newViewPadView Is Nothing Then
																removedTiles.Remove(newViewPadView)
															Else
																' A new pad view gets the shared pad list player and
																' the log flag when it is constructed; a reused one
																' keeps what it already had.
																newViewPadView = New PadView(My.Application.PadMediaListPlayer)
																DirectCast(newViewPadView, PadView).IsLogEnabled = My.Application.AllowedFeatures.LogEnabled
																needSetupTile = True
															End If
															newView = newViewPadView
														End If
													Case "LogView"
														' Needs both the Database and LogEnabled features.
														If My.Application.AllowedFeatures.Database And My.Application.AllowedFeatures.LogEnabled Then
															newView = removedTiles.Where(Function(p) TypeOf p Is LogView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New LogView : needSetupTile = True
															End If
														End If
													Case "MediaItemInfoView"
														If My.Application.AllowedFeatures.Database Then
															newView = removedTiles.Where(Function(p) TypeOf p Is MediaItemInfoView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New MediaItemInfoView : needSetupTile = True
															End If
														End If
													Case "DashboardView"
														If My.Application.AllowedFeatures.Database And My.Application.AllowedFeatures.LogPlayout Then
															containerAllowsFocus = False
															newView = removedTiles.Where(Function(p) TypeOf p Is DashboardView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New DashboardView : needSetupTile = True
															End If
														End If
													Case "SegueEditorView"
														If My.Application.AllowedFeatures.Database And My.Application.AllowedFeatures.SegueEditor Then
															containerAllowsFocus = True
															newView = removedTiles.Where(Function(p) TypeOf p Is SegueEditorView).FirstOrDefault
															If Not newView Is Nothing Then
																removedTiles.Remove(newView)
															Else
																newView = New SegueEditorView : needSetupTile = True
															End If
														End If
													Case "MediaPlayersView"
														containerAllowsFocus = False
														Dim newViewMediaPlayersView As IViewTile = removedTiles.Where(Function(p) TypeOf p Is MediaPlayersView).FirstOrDefault
														If Not newViewMediaPlayersView Is Nothing Then
															removedTiles.Remove(newViewMediaPlayersView)
														Else
															newViewMediaPlayersView = New MediaPlayersView
															needSetupTile = True
														End If
														newView = newViewMediaPlayersView

													Case "MiniMediaPlayersView"
														containerAllowsFocus = False
														Dim newViewMiniMediaPlayersView As IViewTile = removedTiles.Where(Function(p) TypeOf p Is MiniMediaPlayersView).FirstOrDefault
														If Not newViewMiniMediaPlayersView Is Nothing Then
															removedTiles.Remove(newViewMiniMediaPlayersView)
														Else
															newViewMiniMediaPlayersView = New MiniMediaPlayersView
															needSetupTile = True
														End If
														newView = newViewMiniMediaPlayersView
													Case "SmartInfoView"
														containerAllowsFocus = False
														newView = removedTiles.Where(Function(p) TypeOf p Is SmartInfoView).FirstOrDefault
														If Not newView Is Nothing Then
															removedTiles.Remove(newView)
														Else
															newView = New SmartInfoView(My.Application.SmartInfoEngines) : needSetupTile = True
														End If

													Case Else
														' An unknown type warns the user and then falls
														' through to the disabled placeholder.
														MessageBox.Show(String.Format("The selected Layout contains an unknown Tile Type: {0}", t.Type), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
												End Select

												' A tile left without a view, because its feature is
												' off or its type is unknown, is shown as a
												' DisabledTileView in the same place.
												If newView Is Nothing Then
													'create a generic control
													newView = New DisabledTileView
													needSetupTile = True
												End If

												If Not newView Is Nothing Then

													'set the views XML settings
													newView.SetXml(t.TileSettings, Path.GetDirectoryName(info.Filename))

													' LockToStationId is read only after SetXml has been
													' applied.
													If TypeOf newView Is IViewTileStation Then
														With DirectCast(newView, IViewTileStation)
															'use the station specific to the tile (not the container) if specified (normally used with PAD views and layouts)
															If .LockToStationId >= 0 Then restoreStationId = .LockToStationId
														End With
													End If

													' Every tile view must derive from Control, or this
													' cast throws.
													Dim newControl As Control = DirectCast(newView, Control)

													If containerAllowsFocus Then
														newControl.SetResourceReference(FrameworkElement.StyleProperty, "MainWindowTileStyle")
													Else
														newControl.SetResourceReference(FrameworkElement.StyleProperty, "MainWindowNonFocusableTileStyle")
													End If

													'create a new viewHolder from the container type
													Select Case c.Type
														' In a tab container each tile gets its own styled
														' TabItem, headed by the tile's header. Otherwise
														' the container's ContentControl is the holder
														' itself, so setting Content puts the tile straight
														' into the container.
														Case Layout.LayoutScreen.Container.ContainerTypeEnum.TabControl
															Dim newTabItem As TabItem = New TabItem
															newTabItem.Header = t.Header
															newTabItem.SetResourceReference(FrameworkElement.StyleProperty, "MainWindowTabItemStyle")
															t.ViewHolder = newTabItem
														Case Else
															t.ViewHolder = c.View
													End Select
													newView.IsRibbonMinimised = t.RibbonIsMinimised

													' and add it to the ViewHolder
													t.ViewHolder.Content = newView

													t.View = newView

													'yukky special case for ones we want to force a refresh on
													If needSetupTile Then
														' New views are set up by the application with this
														' manager's database object and the chosen station
														' id. Reused views are instead rewired below to the
														' current callback, station, Qae and media engine,
														' and then restarted.
														My.Application.SetupViewTile(newView, MyriadDatabaseBasic, restoreStationId)
													Else
														If TypeOf newView Is IViewTileDatabase Then DirectCast(newView, IViewTileDatabase).AppCallback = My.Application
														If TypeOf newView Is IViewTileStation Then DirectCast(newView, IViewTileStation).StationId = restoreStationId
														If TypeOf newView Is IViewTileQae Then
															Dim contentQae As IViewTileQae = DirectCast(newView, IViewTileQae)
															Dim activeStationInfo As ActiveStationInfo = Nothing
															' Qae is taken only from an active station whose id
															' matches the tile's station id.
															If restoreStationId >= 0 Then My.Application.ActiveStations.TryGetValue(restoreStationId, activeStationInfo)
															If activeStationInfo IsNot Nothing Then
																If DirectCast(contentQae, IViewTileStation).StationId = activeStationInfo.StationInfo.StationId Then contentQae.Qae = activeStationInfo.Qae
															End If
														End If
														If TypeOf newView Is IViewTileEngine Then
															Dim tileMediaEngine As IViewTileEngine = DirectCast(newView, IViewTileEngine)
															Dim requiredMediaEngine As MediaEngine = Nothing
															If TypeOf newView Is IViewTileStation Then
																Dim contentMediaEngine As IViewTileStation = DirectCast(newView, IViewTileStation)
																If contentMediaEngine.LockToStationId >= 0 Then
																	' A station-locked tile uses its station's engine
																	' when that station is active; otherwise the
																	' application's MediaEngine is used. PadMediaList is
																	' Nothing when there is no pad player.
																	If My.Application.ActiveStations.ContainsKey(contentMediaEngine.LockToStationId) Then requiredMediaEngine = My.Application.ActiveStations(contentMediaEngine.LockToStationId).MediaEngine
																End If
															End If
															If requiredMediaEngine Is Nothing Then requiredMediaEngine = My.Application.MediaEngine
															tileMediaEngine.MediaEngine = requiredMediaEngine
															tileMediaEngine.PadMediaList = My.Application.PadMediaListPlayer?.MediaList
														End If

														'do this so that changes to the dates are registered as they are changing and the popups appear with the right dates in the page tile - this would pick up the max and min date settings in a media library view during startup.
														If TypeOf newView Is FavouritesSetView Then
															DirectCast(newView, FavouritesSetView).ViewModel = My.Application.Favourites
														End If

														Try
															' Errors from restarting a reused tile are ignored,
															' so one failing tile does not stop the rest of the
															' layout from being built.
															newView.RestartTile()
														Catch ex As Exception
															' don't care - actually might want to care here
														End Try

													End If

													'load the tile preferences if applicable
													If Not _CurrentUser Is Nothing Then
														If TypeOf newView Is IViewTilePreferences Then

															'grab the tile preferences, save them to our layout
															'this key combines the type name and the index of that tile amoungst all active tiles listed in tile ID ordera (ie the order in the current layout XML)

															Dim t2 As Type = newView.GetType
															' The key mirrors GetAllCurrentTilePreferences, but
															' the index is taken from
															' My.Application.ActiveTiles. If newView is not in
															' that list, the index is -1, no lookup happens and
															' the tile's preferences are reset.
															Dim allSameType = (From p In My.Application.ActiveTiles Where p.GetType Is t2 Select p).ToList
															Dim indexWithinAllActiveTiles As Integer = allSameType.IndexOf(newView)
															Dim x As TilePreferencesBase = Nothing
															Dim strKey As String
															If indexWithinAllActiveTiles >= 0 Then
																Try
																	strKey = TypeName(newView) & "." & ToInvariantString(indexWithinAllActiveTiles)
																	If prefs.ContainsKey(strKey) Then x = prefs(strKey)
																Catch ex As Exception
																	'always move on
																End Try
															End If
															With DirectCast(newView, IViewTilePreferences)
																' No saved entry, or a failed lookup, resets the
																' tile to its defaults instead of keeping earlier
																' settings; this matters for reused views.
																If x Is Nothing Then
																	.ResetPreferences()
																Else
																	.TilePreferences = x
																End If
															End With

														End If
													End If

												End If

											End With

											'if the container is a tab control, select the first tab (tab[0]) as active. Otherwise for a content control anyway because this causes all the focus stuff to work properly
											Select Case c.Type
												Case Layout.LayoutScreen.Container.ContainerTypeEnum.TabControl
													Dim ctrl = DirectCast(.View, TabControl)
													ctrl.Items.Add(t.ViewHolder)
													' Only the first tile's tab is selected and set
													' visible; the other TabItems are added without
													' changing their visibility.
													If t Is c.Tiles.FirstOrDefault Then
														ctrl.SelectedItem = t.ViewHolder
														t.ViewHolder.Visibility = Visibility.Visible
													End If
												Case Else
													Dim ctrl = DirectCast(.View, ContentControl)
													t.ViewHolder.Visibility = Visibility.Visible
											End Select

											'a content control only holds a single tile
											If .Type <> Layout.LayoutScreen.Container.ContainerTypeEnum.TabControl Then Exit For
										Next

									End With
								Next
							End With
						End If
					Next

					'cleanup any removed tiles that we don't use
					Append("Cleaning up any leftover tile content")
					' Old views the new layout did not claim are torn down here; claimed ones were
					' already taken out of this list when they were reused.
					For Each t In removedTiles
						My.Application.TeardownViewTile(t)
					Next
					removedTiles.Clear()

					'set the current users heavy metal prefs so that the next startup re-uses this one
					If Not _CurrentUser Is Nothing And String.IsNullOrWhiteSpace(_ForceLayoutName) Then
						' The layout is stored by Header and read back by Header at login. This is
						' skipped when a layout is forced, so the user's own choice is kept.
						_CurrentUser.Preferences.Layout.SelectedLayoutNames(GetComputerComponentString()) = info.Header
					End If

					' Raised again because the setter notified before any views existed; bindings
					' now see the fully built layout.
					NotifyPropertyChanged("ActiveLayout")
					_ActiveLayout.SendMetricsStatistics("ActiveLayout", Nothing)

					'sorry, don't know where else to put this
					My.Application.SendTilePreferenceMetrics()

				End With

			End Using

			ExitMethod("Success")

		End Sub

		''' <summary>
		''' Detaches each tile view from its holder and each container view from its screen panel,
		''' clearing the layout's view references. It returns the detached tile views without
		''' tearing them down, leaving the caller to reuse them (SelectLayout) or tear them down
		''' (ProcessUserLoggedOut). It returns Nothing if there is no active layout or if an
		''' exception occurs part way; views detached before the exception are then not returned.
		''' </summary>
		Friend Function RemoveActiveLayoutTiles() As List(Of IViewTile)
			Const methodName As String = "RemoveActiveLayoutTiles"
			EnterMethod2(DebugMode.Normal, "", methodName)

			If Me._ActiveLayout Is Nothing Then 'there is no current layout, activeLayout.Hide results in null reference exception
				ExitMethod2(DebugMode.Normal, "No active layout", methodName)
				Return Nothing
			End If

			Try
				Dim removedTiles As New List(Of IViewTile)
				For Each s In _ActiveLayout.Screens
					For Each c In s.Containers
						For Each t In c.Tiles
							If Not t.View Is Nothing Then
								removedTiles.Add(t.View)

								If Not t.ViewHolder Is Nothing Then
									' Clearing Content first releases the tile from its holder; a
									' WPF element can have only one parent, so it must be free
									' before a new holder takes it.
									t.ViewHolder.Content = Nothing
									If TypeOf t.ViewHolder Is TabItem Then
										'remove the tab ctrl from the tabcontrol
										Dim tc = DirectCast(t.ViewHolder.Parent, TabControl)
										Try
											tc.Items.Remove(t.ViewHolder)
										Catch ex As Exception
											'failure on tab item remove, might the the active tile which causes the tab to drop out magically which in turn causes an excpetion on main window unload - let the error slide
										End Try

									Else
										Dim contentCtrl = TryCast(c.View, ContentControl)
										If Not contentCtrl Is Nothing Then
											If contentCtrl.Content Is t.ViewHolder Then contentCtrl.Content = Nothing
										End If
									End If
									t.ViewHolder = Nothing
								End If

								t.View = Nothing


							End If
						Next
						If Not c.View Is Nothing Then
							' Container views are removed from the screen panel so the next layout
							' starts from an empty panel.
							s.View.Children.Remove(c.View)
							c.View = Nothing
						End If
					Next
					s.View = Nothing
				Next
				ExitMethod2(DebugMode.Normal, "", methodName)
				Return removedTiles
			Catch ex As Exception
				ReportError("removing all active tiles from the Layout", ex, True)
				ExitMethod2(DebugMode.Normal, "failed", methodName)
				Return Nothing
			End Try
		End Function

#End Region

		''' <summary>
		''' Private, so the manager cannot be created without its dispatcher, folder and screen
		''' settings.
		''' </summary>
		Private Sub New()
		End Sub
		''' <summary>
		''' Stores the settings, resolves which screens to use and then loads the layout lists, so
		''' they are ready before any login.
		''' </summary>
		Public Sub New(ByVal dispatcher As Dispatcher, ByVal localLayoutsPath As String, ByVal firstScreen As Integer, ByVal numberScreens As Integer, ByVal databaseBasic As MyriadDatabaseBase, ByVal appComponentName As String)
			_Dispatcher = dispatcher
			_LocalLayoutsPath = localLayoutsPath
			_AppComponentName = appComponentName

			Me.MyriadDatabaseBasic = databaseBasic

			'The screen and monitor numbers are 1-based indexes
			'for screen numbers there are basically 3 ways we can expect to get this from: a commandline override (/ScreenNumber), from the layout the user selects (LayoutScreen.Number), from the current installation (Screen controls and EffectivePadScreen)

			Dim f As Integer = firstScreen
			Dim n = Environment.CommandLine
			' A /Screen switch on the command line, or failing that /Monitor, overrides
			' firstScreen with the text after '=', converted by Val; non-numeric text gives 0.
			If n.IndexOf("/Screen", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
				f = Val(GetStringSection2(Environment.CommandLine, "/Screen", "=", False, " ", True))
			Else
				If n.IndexOf("/Monitor", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
					f = Val(GetStringSection2(Environment.CommandLine, "/Monitor", "=", False, " ", True))
				End If
			End If
			f = ToRange(f, 1, System.Windows.Forms.Screen.AllScreens.Count)

			' Without an override, the count is at least 1 and no more than the screens from f to
			' the last one. With 3 screens, f = 2 and numberScreens = 5, this gives Math.Min(5, 3
			' - 2 + 1) = 2.
			Dim ns As Integer = Math.Min(Math.Max(numberScreens, 1), System.Windows.Forms.Screen.AllScreens.Count - f + 1)
			' /MaxScreens, or failing that /MaxMonitors, replaces that count, which is then
			' bounded again by the same screen range.
			If n.IndexOf("/MaxScreens", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
				ns = Val(GetStringSection2(Environment.CommandLine, "/MaxScreens", "=", False, " ", True))
			Else
				If Environment.CommandLine.IndexOf("/MaxMonitors", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
					ns = Val(GetStringSection2(Environment.CommandLine, "/MaxMonitors", "=", False, " ", True))
				End If
			End If
			ns = ToRange(ns, 1, System.Windows.Forms.Screen.AllScreens.Count - f + 1)

			Me.NumberScreens = ns
			Me.FirstScreenNumber = f

			LoadLayouts()

		End Sub

		''' <summary>
		''' Set once by the constructor and used at login to work out the system aspect ratio.
		''' </summary>
		Friend NumberScreens As Integer
		Friend FirstScreenNumber As Integer

	End Class

End Namespace
