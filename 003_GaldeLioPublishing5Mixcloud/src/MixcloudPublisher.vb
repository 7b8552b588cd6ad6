' Publishes a MixcloudUpload to Mixcloud. EditItem shows the upload dialog for an item.
' CheckIsAuthorisedAsync tests the stored access token with a /me request, and if that fails it
' opens an OAuth browser window; AuthWindowNavigating then watches that window's frame loads for a
' code, swaps it for an access token, stores the token and closes the dialog through DialogResult.
' PublishItemAsync validates and converts the audio, builds multipart form data with
' CreateFormData and posts it through UploadRequestAsync. The access token in the shared _Settings
' object is read by the /me and /upload calls and is cleared when authorisation fails, so
' authorisation has to succeed before publishing or reading the account name.
Imports GaldeLio.Common5
Imports System.ComponentModel
Imports System.Windows

Public Class MixcloudPublisher
    Implements IPublisher

    ''' <summary>
    ''' AUTH_REDIRECT_URL is sent both in the authorize request and in the token exchange; OAuth
    ''' requires the two redirect values to match.
    ''' </summary>
    Private Const AUTH_REDIRECT_URL As String = "www.galdelio.com"
    Private Const MIXCLOUD_BRAPP_OAUTH_KEY As String = "YOUR_MIXCLOUD_CLIENT_ID"
    Private Const MIXCLOUD_BRAPP_OAUTH_SECRET As String = "YOUR_MIXCLOUD_CLIENT_SECRET"

    ''' <summary>
    ''' Filter strings use the file-dialog "description|patterns" format and are Friend so other
    ''' classes in this assembly can use them.
    ''' </summary>
    Friend Const PICTURE_FILTER = "Supported image formats (*.bmp, *.jpg, *.jpeg, *.gif, *.png)|*.bmp;*.jpg;*.jpeg;*.gif;*.png"
    Friend Const AUDIO_FILTER = "Supported audio formats (*.wav, *.mp2, *.mp3, *.aac, *.m4a, *.mp4, *.ogg)|*.wav;*.mp2;*.mp3;*.aac;*.m4a;*.mp4;*.ogg"

    ''' <summary>
    ''' CheckIsAuthorisedAsync creates a new window here on each interactive run.
    ''' AuthWindowNavigating reads it from the browser's load event, so it sets DialogResult through
    ''' the window's Dispatcher.
    ''' </summary>
    Private mAuthWindow As SocialAuthWindow

    Private _Settings As MixcloudSettings
    ''' <summary>
    ''' Used only at the end of a successful PublishItemAsync, to send the "PublishItem" timing and
    ''' size metrics.
    ''' </summary>
    Private _Metrics As New GaldeLio.Common5.Metrics.ObjectWatcher(Me)

    ''' <summary>
    ''' creates the publisher object with the specified settings.
    ''' </summary>
    Public Sub New(newSettings As MixcloudSettings)
        ' The settings object is kept by reference, so access tokens written or cleared by this
        ' class are seen by whoever passed it in.
        _Settings = newSettings
    End Sub

    Public Property CanEditSettings As Boolean = True Implements IPublisher.CanEditSettings
    Public Property SilentMode As Boolean Implements IPublisher.SilentMode
    Public ReadOnly Property Settings As PublishSettingsBase Implements IPublisher.Settings
        Get
            Return _Settings
        End Get
    End Property

    Public Property ParentElement As FrameworkElement Implements IPublisher.ParentElement
    ''' <summary>
    ''' Rect.Empty marks "no rectangle". EditItem and CheckIsAuthorisedAsync then place their
    ''' windows relative to ParentElement instead.
    ''' </summary>
    Public Property ParentRect As Rect = Rect.Empty Implements IPublisher.ParentRect

    Public Property Progress As ProgressClass Implements IPublisher.Progress

    ''' <summary>
    ''' ByRef lets a Nothing item be replaced by a new MixcloudUpload that the caller gets back. The
    ''' return value is the dialog result; any exception is logged and gives False, because result
    ''' keeps its default.
    ''' </summary>
    Public Function EditItem(ByRef item As IPublishable) As Boolean Implements IPublisher.EditItem
        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        If item Is Nothing Then
            item = New MixcloudUpload
        End If

        item.ParentElement = Me.ParentElement

        Dim result As Boolean
        Try

            Dim win As New MixcloudUploadWindow(Me)
            ' CType throws if the item is another IPublishable type; the Catch below logs that and
            ' EditItem returns False.
            win.ViewModel = New MixcloudUploadViewModel(CType(item, MixcloudUpload))

            If Me.ParentRect.Equals(Rect.Empty) Then
                HelperWpf.CenterOverElement(win, Me.ParentElement)
            Else
                HelperWpf.CenterOverRect(win, Me.ParentRect.X, Me.ParentRect.Y, Me.ParentRect.Width, Me.ParentRect.Height)
            End If
            result = win.ShowDialog
            win = Nothing

        Catch ex As Exception
            Common5.___BRDebug.AppendException(Common5.___BRDebug.DebugMode, ex)

        Finally
            Common5.___BRDebug.ExitMethod2(DebugScope)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' creates the form data that should be sent to Mixcloud to create the upload.
    ''' </summary>
    Private Function CreateFormData(item As MixcloudUpload) As Net.Http.MultipartFormDataContent

        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        Dim result As New Net.Http.MultipartFormDataContent()

        Try

            ' A blank or whitespace name is sent as "Untitled", so the name field is always
            ' present.
            result.Add(New Net.Http.StringContent(If(String.IsNullOrWhiteSpace(item.Name), "Untitled", item.Name)), "name")

            ' Missing files are skipped without error. The audio part always uses the field name
            ' and file name "mp3", whatever the file's extension.
            If ___BRGeneral.CheckFileExists(item.AudioFileToUpload) Then
                ' ProgressStreamContent reports into Progress as the body is read, captioned with
                ' the item name so the audio and picture parts can be told apart.
                result.Add(New ProgressStreamContent(item.AudioFileToUpload, Progress, $"{item.Name} (audio)"), "mp3", "mp3")
            End If

            If ___BRGeneral.CheckFileExists(item.PictureFilename) Then
                result.Add(New ProgressStreamContent(item.PictureFilename, Progress, $"{item.Name} (picture)"), "picture", New IO.FileInfo(item.PictureFilename).Name)
            End If

            If Not String.IsNullOrWhiteSpace(item.Description) Then
                result.Add(New Net.Http.StringContent(item.Description), "description")
            End If

            ' Duplicates are removed first, then indexes 0 to 4 are checked, and blank tags are
            ' skipped but keep their slot. Example: tags {"a","a","","b"} become {"a","","b"},
            ' which sends tags-0-tag=a and tags-2-tag=b, and no tags-1-tag.
            Dim tagList As List(Of String) = item.Tags.Distinct.ToList
            For index As Integer = 0 To 4
                If tagList.Count > index AndAlso Not String.IsNullOrWhiteSpace(tagList(index)) Then
                    result.Add(New Net.Http.StringContent(tagList(index)), $"tags-{index}-tag")
                End If
            Next

            ' The publish time, comment and stats options are sent only for pro accounts; for
            ' other accounts they are ignored.
            If item.IsProAccount Then

                Select Case item.PublishTimeType

                    Case PublishTimeEnum.KeepUnlisted
                        ' Only the Scheduled choice sends a date. Immediately sends nothing, which
                        ' leaves the publish time to Mixcloud.
                        result.Add(New Net.Http.StringContent("1"), "unlisted")

                    ' The date is converted to UTC and written in ISO 8601 form with a literal
                    ' trailing Z. A Nothing PublishDate throws here, and the Catch logs it and
                    ' rethrows.
                    Case PublishTimeEnum.Scheduled
                        ' double cast required to avoid a compiler error in VS2012
                        result.Add(New Net.Http.StringContent(CType(item.PublishDate, Date?).Value.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")), "publish_date")

                    Case PublishTimeEnum.Immediately
                        ' do nothing now
                End Select

                ' Flags are sent as the string "1" and omitted when false.
                If item.DisableComments Then result.Add(New Net.Http.StringContent("1"), "disable_comments")

                If item.HideStats Then result.Add(New Net.Http.StringContent("1"), "hide_stats")

            End If

            ' index2 counts every section, including ones with all text fields blank, so the
            ' sections are numbered 0, 1, 2… with no gaps, and each one sends a start_time.
            Dim index2 As Integer
            For Each section As MixcloudUploadSection In item.Sections

                If Not String.IsNullOrWhiteSpace(section.ArtistName) Then
                    result.Add(New Net.Http.StringContent(section.ArtistName), $"sections-{index2}-artist")
                End If

                If Not String.IsNullOrWhiteSpace(section.TrackTitle) Then
                    result.Add(New Net.Http.StringContent(section.TrackTitle), $"sections-{index2}-song")
                End If

                If Not String.IsNullOrWhiteSpace(section.ChapterName) Then
                    result.Add(New Net.Http.StringContent(section.ChapterName), $"sections-{index2}-chapter")
                End If

                ' The start time is cut down to whole seconds, so 125.9 s becomes 125, and the
                ' value is turned into a string for StringContent.
                result.Add(New Net.Http.StringContent(Math.Floor(section.StartTime.TotalSeconds)), $"sections-{index2}-start_time")

                index2 += 1
            Next

        Catch ex As Exception
            Common5.___BRDebug.AppendException(Common5.___BRDebug.DebugMode, ex)
            ' Rethrown so PublishItemAsync can wrap it with its "creating the data" message.
            Throw
        Finally
            Common5.___BRDebug.ExitMethod2(DebugScope)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' handles checking for an OAuth code in the URL.
    ''' </summary>
    Private Async Sub AuthWindowNavigating(sender As Object, e As CefSharp.FrameLoadStartEventArgs)

        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        ' extract the OAuth code, if available, and exchange it for a permanent access token.
        If e.Url Like "*code=*" AndAlso Not e.Url Like "*/access_token?*" Then

            ' Everything after the first "code=" is taken as the code, including any later query
            ' parameters: "...?code=abc&state=x" gives "abc&state=x". URLs that contain
            ' "/access_token?" were excluded above.
            Dim code As String = e.Url.Substring(e.Url.IndexOf("code=") + "code=".Length)

            ' pass the OAuth code to Mixcloud and exchange it for an access token.
            Try
            ' A plain GET to the token endpoint that sends the client id, the matching redirect,
            ' the client secret and the code.
            Dim authRequest As Net.HttpWebRequest = Net.WebRequest.Create(
                $"{_Settings.WebUrl}/oauth/access_token?client_id={MIXCLOUD_BRAPP_OAUTH_KEY}&redirect_uri={AUTH_REDIRECT_URL}&client_secret={MIXCLOUD_BRAPP_OAUTH_SECRET}&code={code}")

            Using authResponse As Net.HttpWebResponse = Await authRequest.GetResponseAsync
                Using respStream As IO.Stream = authResponse.GetResponseStream()

                    ' The whole response is buffered and then decoded with Encoding.Default, the
                    ' system's ANSI code page on .NET Framework.
                    Dim Buffer As New IO.MemoryStream()
                    Await respStream.CopyToAsync(Buffer)

                    ' NUL characters are stripped before the JSON is parsed.
                    Dim json As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(System.Text.Encoding.Default.GetString(Buffer.ToArray()).Replace(Chr(0), "").Trim)
                    ' Late-bound Item lookup on the parsed JSON. Storing the token in _Settings is
                    ' what later API calls depend on.
                    _Settings.AccessToken = json.Item("access_token")

                    ' tell the calling code that the authorisation succeeded so it can close the window
                    mAuthWindow.Dispatcher.Invoke(Sub() mAuthWindow.DialogResult = True)

                End Using
            End Using
            Catch ex As Exception
                Common5.___BRDebug.AppendException(Common5.___BRDebug.DebugMode, ex)
                ' DialogResult is set only while the window is visible, because WPF throws if it
                ' is set on a dialog that has already closed. False makes ShowDialog return False,
                ' so CheckIsAuthorisedAsync throws, clears the token and returns False.
                mAuthWindow.Dispatcher.Invoke(Sub()
                                                  If mAuthWindow.IsVisible Then mAuthWindow.DialogResult = False
                                              End Sub)
            End Try

        End If

        ' The handler is Async Sub, so the browser event returns at the first Await and this line
        ' runs only after the token exchange has finished.
        Common5.___BRDebug.ExitMethod2(DebugScope)

    End Sub


    ''' <summary>
    ''' Runs the item task to create the upload.
    ''' </summary>
    Public Async Function PublishItemAsync(item As IPublishable) As Task(Of Boolean) Implements IPublisher.PublishItemAsync

        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        Dim formData As Net.Http.MultipartFormDataContent = Nothing
        Dim upload As MixcloudUpload = Nothing
        ' One stopwatch times the whole publish: convertDuration is the time from the start
        ' through validation and conversion, and totalPublishDuration runs to the end of the
        ' upload.
        Dim watch As New Stopwatch()

        ' track how long this takes
        watch.Start()

        Try

            Dim metrics As New Dictionary(Of String, Double)
            ' TryCast gives Nothing for both a null item and a wrong type, so one check covers
            ' both.
            upload = TryCast(item, MixcloudUpload)
            If upload Is Nothing Then
                Throw New Exception("item is null or of the wrong type for this Publisher.")
            End If

            If Me.Progress IsNot Nothing Then
                Me.Progress.CurrentActionCaption = "Preparing Upload..."
                Me.Progress.CurrentActionProgress = 0
            End If
            ___BRDebug.Append("Validating item")

            ' validate that the request contains required information before posting it
            upload.Validate()

            ___BRDebug.Append("Validating Audio File")

            ' validate that the audio file can be copied to the temp location
            upload.ValidateAudioFile(Me.SilentMode)

            ' converts the audio file to MP3 format if required
            Await upload.ConvertAudioFileAsync(Me.Progress, Me.SilentMode)
            ' The length is read after conversion, so it is the size of the file actually
            ' uploaded.
            metrics("fileLength") = ___BRGeneral.GetFileLength(upload.AudioFileToUpload)
            metrics("convertDuration") = watch.ElapsedMilliseconds

            ' Converts the current object to a form that can be submitted to Mixcloud's upload API.
            Try
                ' The wrapping exception keeps the original as InnerException and adds what step
                ' failed.
                formData = CreateFormData(CType(item, MixcloudUpload))
            Catch ex As Exception
                Throw New Exception("creating the data to send to Mixcloud", ex)
            End Try

            If Me.Progress IsNot Nothing Then
                Me.Progress.CurrentActionCaption = "Uploading..."
                Me.Progress.CurrentActionProgress = 0
            End If

            ' submit the request data to the API, and handle the response.
            Await UploadRequestAsync(formData)

            watch.Stop()
            metrics("totalPublishDuration") = watch.ElapsedMilliseconds
            _Metrics.TrackEvent("PublishItem", Nothing, metrics)

            If Me.Progress IsNot Nothing Then Me.Progress.CurrentActionProgress = 100
            ' Every failure is rethrown, so this method returns True or throws; it never returns
            ' False.
            Return True

        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            Throw

        Finally
            ' Disposing the multipart content also disposes the parts added to it, including the
            ' file streams, whether or not the upload succeeded.
            If formData IsNot Nothing Then
                formData.Dispose()
            End If
            Common5.___BRDebug.ExitMethod2(DebugScope)
        End Try

    End Function

    Private Async Function UploadRequestAsync(formData As Net.Http.MultipartFormDataContent) As Task

        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        ' The full form body is read as a string for the debug log before the request is sent.
        Dim response = Await formData.ReadAsStringAsync()
        ___BRDebug.Append(response)

        Dim result As Net.Http.HttpResponseMessage = Nothing
        Dim sResponse As String = ""

        Try

            ' The access token travels as a query parameter; if the token is empty, the server
            ' answers with a failure status.
            Dim u As New Uri($"{_Settings.ApiUrl}/upload/?access_token={_Settings.AccessToken}")
            Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, u) With {.Content = formData}

                Using client As New Net.Http.HttpClient()

                    ' Raises HttpClient's default 100-second timeout to ten minutes so large audio
                    ' bodies can finish sending.
                    client.Timeout = TimeSpan.FromMinutes(10)
                    result = Await client.SendAsync(request, Net.Http.HttpCompletionOption.ResponseContentRead)
                    ' The body is read before EnsureSuccessStatusCode, so the server's error text
                    ' is in sResponse when the Catch runs.
                    sResponse = Await result.Content.ReadAsStringAsync()
                    result.EnsureSuccessStatusCode()

                End Using

            End Using

        Catch ex As Exception
            ' A non-null result means the server answered, so its response text goes into the
            ' error message. Otherwise the failure came before any response, and only the
            ' exception message is used.
            If result IsNot Nothing Then

                ___BRDebug.Append($"RESPONSE: {sResponse}")

                If result.Headers.Contains("Retry-After") Then
                    Dim retry As String = $"Rate Limit Exceeded: retry in {result.Headers.RetryAfter.Delta.ToString}."
                End If

                Throw New Exception($"Failed to publish to Mixcloud:{Environment.NewLine}{Environment.NewLine}{sResponse}", ex)

            Else ' Probably a problem converting the file.
                ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
                Throw New Exception($"Failed to publish to Mixcloud:{Environment.NewLine}{Environment.NewLine}{ex.Message}")

            End If

        Finally
            ' The response is disposed on both paths; the Using blocks above handle the request
            ' and the client.
            If result IsNot Nothing Then result.Dispose()
            Common5.___BRDebug.ExitMethod2(DebugScope)

        End Try

    End Function

    ''' <summary>
    ''' Checks if the user is authorised from previous sessions, and runs the OAuth window to set this up if not.
    ''' Returns true if the OAuth window is completed, false if not.
    ''' </summary>
    Public Async Function CheckIsAuthorisedAsync(silent As Boolean) As Task(Of Boolean) Implements IPublisher.CheckIsAuthorisedAsync

        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        Dim Result As Boolean
        Try

            ' A GET to /me is used as a cheap check of whether the stored token is still accepted.
            Dim u As New Uri(_Settings.ApiUrl & "/me?access_token=" & _Settings.AccessToken)
            Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, u)

                Using client As New Net.Http.HttpClient()

                    Using response = Await client.SendAsync(request, Net.Http.HttpCompletionOption.ResponseContentRead)

                        ' Exit Try jumps past the interactive flow and returns True, and the Using
                        ' blocks still dispose. A non-success status falls through: in SilentMode
                        ' that throws, and the Catch clears the token and returns False instead of
                        ' propagating.
                        If response.IsSuccessStatusCode Then
                            ' The authorisation is valid.
                            Result = True
                            Exit Try

                        End If

                    End Using

                End Using

            End Using

            ' if we didn't already check for silent mode, flag an exception
            If Me.SilentMode Then Throw New InvalidOperationException("Mixcloud authorisation cannot be performed if SilentMode is set.")


            Me.mAuthWindow = New SocialAuthWindow

            If Me.ParentRect.Equals(Rect.Empty) Then

                ' The owner is ParentElement if it is a Window, otherwise the window that contains
                ' it. With neither, the auth window has no owner and keeps its default position.
                Dim owner As Window = TryCast(Me.ParentElement, Window)
                If owner Is Nothing AndAlso Me.ParentElement IsNot Nothing Then
                    owner = Window.GetWindow(Me.ParentElement)
                End If
                If owner IsNot Nothing Then
                    Me.mAuthWindow.Owner = owner
                    HelperWpf.CenterOverElement(Me.mAuthWindow, owner)
                End If

            Else
                HelperWpf.CenterOverRect(Me.mAuthWindow, Me.ParentRect.X, Me.ParentRect.Y, Me.ParentRect.Width, Me.ParentRect.Height)
            End If

            Me.mAuthWindow.ViewModel = New SocialAuthWindowViewModel(New SocialAuth)
            ' The handler is attached before Navigate so the redirect carrying the code is not
            ' missed.
            AddHandler Me.mAuthWindow.Navigating, AddressOf AuthWindowNavigating
            Me.mAuthWindow.Navigate(New Uri($"{_Settings.WebUrl}/oauth/authorize?client_id={MIXCLOUD_BRAPP_OAUTH_KEY}&redirect_uri={AUTH_REDIRECT_URL}"))

            ' ShowDialog returns True only when AuthWindowNavigating set DialogResult after a
            ' successful token exchange; a cancelled or failed run throws here.
            If Not Me.mAuthWindow.ShowDialog() Then
                Throw New InvalidOperationException("The authorisation failed or was cancelled by the user.")
            End If

            Result = True

        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)

            ' Any failure, including a network error on the /me check, clears the token so a
            ' rejected or stale token is not reused, and the method returns False.
            If _Settings IsNot Nothing Then _Settings.AccessToken = ""

        End Try

        ' Not in a Finally, but the Catch above swallows exceptions, so this line is still
        ' reached.
        Common5.___BRDebug.ExitMethod2(DebugScope)
        Return Result

    End Function

    ''' <summary>
    ''' gets the account name for the Mixcloud account currently associated with this Publisher.
    ''' </summary>
    Public Async Function GetAccountNameFromTokenAsync() As Task(Of String) Implements IPublisher.GetAccountNameFromTokenAsync

        Const DebugScope = Common5.DebugMode.Normal
        Common5.___BRDebug.EnterMethod2(DebugScope)

        Dim result As String = ""

        Try

            Dim u As New Uri(_Settings.ApiUrl & "/me?access_token=" & _Settings.AccessToken)
            Using request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, u)

                Using client As New Net.Http.HttpClient()

                    Using response = Await client.SendAsync(request, Net.Http.HttpCompletionOption.ResponseContentRead)
                        ' The body is read before the status check so that a failure can report
                        ' the server's error.message text.
                        Dim s As String = Await response.Content.ReadAsStringAsync()
                        Dim ResponseObject As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(s)

                        If response.IsSuccessStatusCode Then
                            result = ResponseObject.item("name")
                        Else
                            ' An error body without error.message, or a body that is not JSON,
                            ' throws instead, and the Catch below rethrows it either way.
                            Throw New Exception(ResponseObject.item("error").item("message"))
                        End If

                    End Using

                End Using

            End Using

        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Throw

        Finally
            Common5.___BRDebug.ExitMethod2(DebugScope)
        End Try

        ' On success this is the account's name field from the /me response.
        Return result

    End Function

End Class
