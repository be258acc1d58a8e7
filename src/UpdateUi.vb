' Drives the update dialogs: a manual check, an offer, and a download-and-install flow. Each is a
' modal task dialog whose page is swapped in place as async work finishes. Work starts from each
' page's Created event, and the blocking ShowDialog call returns only once the last page closes.
' The code after that call cancels outstanding work and, if the user picked Install, opens the
' install dialog. A shared busy flag keeps checks, offers and installs from overlapping, and a
' finished install clears the offered update and skipped version before restarting the app.
Imports System.Threading

'''<summary>
'''User-facing side of updating: the dialogs and notifications that talk to the user,
'''while <see cref="UpdateService"/> does the chores.
'''</summary>
Public NotInheritable Class UpdateUi
    ''' <summary>
    ''' Held for the whole of a check, offer or install; CheckNow, ShowOffer and CheckInBackground
    ''' return at once while it is set.
    ''' </summary>
    Private Shared _busy As Boolean
    Private Shared _Available As AvailableUpdate

    Private Sub New()
    End Sub

    '''<summary>The update currently offered to the user, or Nothing. Update through <see cref="SetAvailable"/>, not this directly.</summary>
    Public Shared Property Available As AvailableUpdate
        Get
            Return _Available
        End Get
        Set(value As AvailableUpdate)
            _Available = value
        End Set
    End Property

    ''' <summary>
    ''' CheckNow, the Skip button, Install and CheckInBackground all change the offered update
    ''' through this one method.
    ''' </summary>
    Private Shared Sub SetAvailable(update As AvailableUpdate)
        Available = update
    End Sub

    '''<summary>Check for updates now, showing progress, then offering anything found.</summary>
    Public Shared Sub CheckNow(owner As IWin32Window)
        If _busy Then Return

        _busy = True
        Using cancel As New CancellationTokenSource()
            Try
                Dim page As New TaskDialogPage() With {
                    .Caption = AppInfo.ProductName,
                    .Heading = "Checking for updates…",
                    .Text = "Looking for a newer version on wellatec.com.",
                    .Icon = TaskDialogIcon.Information,
                    .ProgressBar = New TaskDialogProgressBar(TaskDialogProgressBarState.Marquee),
                    .AllowCancel = True
                }
                page.Buttons.Add(TaskDialogButton.Cancel)
                Dim chosen As AvailableUpdate = Nothing
                ' Runs once the dialog is on screen; ShowDialog below blocks until the user closes
                ' the final page, so the check runs inside the modal loop.
                AddHandler page.Created,
                    Async Sub()
                        Try
                            Dim r = Await UpdateService.CheckAsync(cancel.Token)
                            ' If the user closed the dialog while the check was running, the page
                            ' is no longer bound and cannot be navigated.
                            If page.BoundDialog Is Nothing Then Return

                            If r.Update IsNot Nothing Then
                                SetAvailable(r.Update)
                                ' Unlike the background check, a manual check offers a version
                                ' even if it was skipped earlier; clicking Install only records
                                ' the choice, and installing starts after the dialog closes.
                                page.Navigate(OfferPage(r.Update, Sub() chosen = r.Update))
                            ElseIf r.Error IsNot Nothing Then
                                ' The final True gives the error page a button for downloading by
                                ' hand.
                                page.Navigate(MessagePage("Couldn’t check for updates", r.Error, TaskDialogIcon.Warning, True))
                            Else
                                SetAvailable(Nothing)
                                page.Navigate(MessagePage($"{AppInfo.ProductName} is up to date", $"Version {UpdateService.CurrentVersion.ToString(3)} is the latest version.", TaskDialogIcon.Information, False))
                            End If
                        Catch ex As OperationCanceledException
                        Catch ex As Exception
                            AppLog.Error(ex, "Checking for updates")
                        End Try
                    End Sub
                ShowDialog(owner, page)
                ' Stops a check still running after the user closed the dialog; the handler
                ' swallows the resulting OperationCanceledException.
                cancel.Cancel()
                ' Install runs while _busy is still set; its own Finally clears the flag before
                ' this one does.
                If chosen IsNot Nothing Then Install(chosen, owner)
            Finally
                _busy = False
            End Try
        End Using
    End Sub

    '''<summary>Show the dialog offering <paramref name="update"/>.</summary>
    Public Shared Sub ShowOffer(update As AvailableUpdate, owner As IWin32Window)
        If update Is Nothing OrElse _busy Then Return

        ' The guard stays set while the offer is open, so no check or second offer starts beside it.
        _busy = True
        Try
            Dim chosen As AvailableUpdate = Nothing
            ShowDialog(owner, OfferPage(update, Sub() chosen = update))
            If chosen IsNot Nothing Then Install(chosen, owner)
        Finally
            _busy = False
        End Try
    End Sub

    Private Shared Function OfferPage(update As AvailableUpdate, onInstall As Action) As TaskDialogPage
        ' Three-part form, e.g. 2.4.1, the same form stored as SkippedVersion and compared in
        ' CheckInBackground.
        Dim version = update.Version.ToString(3)

        Dim text = $"You have version {UpdateService.CurrentVersion.ToString(3)}. {AppInfo.ProductName} closes, updates and opens again by itself; your menu and settings stay as they are."
        ' Release notes are added after a blank line only when they hold more than whitespace.
        If update.Notes.Trim().Length > 0 Then
            text &= Environment.NewLine & Environment.NewLine & update.Notes.Trim()
        End If

        Dim page As New TaskDialogPage() With {
            .Caption = AppInfo.ProductName,
            .Heading = $"Version {version} is available",
            .Text = text,
            .Icon = TaskDialogIcon.Information,
            .AllowCancel = True
        }
        ' Only an https address becomes a footnote link; EnableLinks is needed for the anchor
        ' markup to show as a clickable link.
        If Not String.IsNullOrEmpty(update.ReleaseNotesUrl) AndAlso update.ReleaseNotesUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            page.EnableLinks = True
            page.Footnote = New TaskDialogFootnote($"<a href=""{update.ReleaseNotesUrl}"">What’s new in version {version}</a>")
            AddHandler page.LinkClicked,
                Sub(s, e)
                    Launcher.OpenUrl(e.LinkHref)
                End Sub
        End If

        Dim install As New TaskDialogButton("&Install and Restart", allowCloseDialog:=True, enabled:=True)
        Dim skip As New TaskDialogButton("&Skip This Version", allowCloseDialog:=True, enabled:=True)
        Dim later As New TaskDialogButton("&Not Now", allowCloseDialog:=True, enabled:=True)

        ' All three buttons close the dialog; Install only runs the caller's callback, which
        ' records the choice for the caller to act on after the dialog closes.
        AddHandler install.Click, Sub(s, e) onInstall()
        AddHandler skip.Click, Sub(s, e)
                                   ' Storing the version keeps CheckInBackground from notifying
                                   ' about it again; Not Now stores nothing, so the same version
                                   ' comes back on the next due check.
                                   Settings.SkippedVersion = version
                                   SetAvailable(Nothing)
                               End Sub

        page.Buttons.Add(install)
        page.Buttons.Add(skip)
        page.Buttons.Add(later)
        page.DefaultButton = install

        Return page
    End Function

    ''' <summary>
    ''' Builds a result page with a Close button, optionally preceded by a button that opens the
    ''' download page in the browser.
    ''' </summary>
    Private Shared Function MessagePage(heading As String, text As String, icon As TaskDialogIcon, Optional offerDownload As Boolean = False) As TaskDialogPage
        Dim page As New TaskDialogPage() With {.Caption = AppInfo.ProductName, .Heading = heading, .Text = text, .Icon = icon, .AllowCancel = True}
        If offerDownload Then
            Dim download As New TaskDialogButton("&Download from wellatec.com", allowCloseDialog:=True, enabled:=True)
            AddHandler download.Click, Sub() Launcher.OpenUrl("https://wellatec.com/software/windows/launch-from-systray/")
            page.Buttons.Add(download)
        End If
        page.Buttons.Add(TaskDialogButton.Close)
        Return page
    End Function

    '''<summary>Download and install, with progress, then close and open the app again by itself.</summary>
    Private Shared Sub Install(update As AvailableUpdate, owner As IWin32Window)
        ' Called from CheckNow and ShowOffer after their dialog has closed; the flag is set here
        ' so nothing else starts during the download.
        _busy = True

        ' Becomes True only after installation finished; the restart waits until the dialog has
        ' closed and the flag is cleared.
        Dim restarting = False
        Using cancel As New CancellationTokenSource()
            Try
                Dim bar As New TaskDialogProgressBar() With {.Minimum = 0, .Maximum = 100}
                Dim page As New TaskDialogPage() With {
                    .Caption = AppInfo.ProductName,
                    .Heading = $"Downloading version {update.Version.ToString(3)}…",
                    .Text = "The download is checked before anything is installed.",
                    .Icon = TaskDialogIcon.Information,
                    .ProgressBar = bar,
                    .AllowCancel = True
                }
                page.Buttons.Add(TaskDialogButton.Cancel)
                AddHandler page.Created,
                    Async Sub()
                        Try
                            ' Created on the UI thread, so reports reach the bar there; a fraction
                            ' is scaled and clamped, e.g. 0.425 gives 42.5, which CInt rounds to
                            ' even as 42, while 1.2 is held at 100 and a negative value at 0.
                            Dim progress = New Progress(Of Double)(Sub(p) bar.Value = CInt(Math.Min(Math.Max(p * 100, 0), 100)))
                            Dim stagedExe = Await UpdateService.DownloadAndStageAsync(update, progress, cancel.Token)

                            ' The user may have closed the dialog just as the download finished.
                            If page.BoundDialog Is Nothing Then Return

                            page.Heading = "Installing…"
                            page.Text = $"{AppInfo.ProductName} will open again in a moment."
                            bar.State = TaskDialogProgressBarState.Marquee
                            ' Disabling every button, Cancel included, leaves no button for
                            ' stopping the install from this dialog.
                            For Each button As TaskDialogButton In page.Buttons
                                button.Enabled = False
                            Next

                            ' Runs on a thread-pool thread so the marquee keeps moving; no
                            ' cancellation token is passed, so this step runs to its end once
                            ' begun.
                            Await Task.Run(Sub() UpdateService.Install(stagedExe, Nothing))
                            restarting = True
                            ' Closing the dialog makes ShowDialog return; the restart itself
                            ' happens after the cleanup below.
                            page.BoundDialog?.Close()
                        Catch ex As OperationCanceledException
                            ' The user closed the dialog. Nothing was installed.
                        Catch ex As UpdateNotPossibleException
                            ' The exception carries a sentence the user can act on.
                            AppLog.Caught(ex)
                            ' Navigating keeps the same dialog open, now with the explanation and
                            ' a download button.
                            If page.BoundDialog IsNot Nothing Then page.Navigate(MessagePage("The update can’t be installed from here", ex.Message & " Download the new version from wellatec.com instead.", TaskDialogIcon.Warning, True))
                        Catch ex As Exception
                            AppLog.Error(ex, "Installing an update")
                            If page.BoundDialog IsNot Nothing Then page.Navigate(MessagePage("The update wasn’t installed", ex.Message & Environment.NewLine & Environment.NewLine & $"{AppInfo.ProductName} is unchanged. You can try again later, or download the new version from wellatec.com.", TaskDialogIcon.Warning, True))
                        End Try
                    End Sub

                ShowDialog(owner, page)
                ' Ends a download still in progress when the user closed the dialog.
                cancel.Cancel()
            Finally
                _busy = False
            End Try
        End Using

        ' The offered update and skipped version are cleared before Restart is called with
        ' --updated.
        If restarting Then
            SetAvailable(Nothing)
            Settings.SkippedVersion = ""
            AppController.Current?.Restart("--updated")
        End If
    End Sub

    Private Shared Sub ShowDialog(owner As IWin32Window, page As TaskDialogPage)
        ' With no owner, as when the offer comes from a notification posted by CheckInBackground,
        ' the dialog is centred on the screen.
        If owner IsNot Nothing Then
            TaskDialog.ShowDialog(owner, page, TaskDialogStartupLocation.CenterOwner)
        Else
            TaskDialog.ShowDialog(page, TaskDialogStartupLocation.CenterScreen)
        End If
    End Sub

    '''<summary>What is pending from last time, once the app is running again.</summary>
    Public Shared Sub AfterStart(updated As Boolean)
        If updated Then
            Notifier.Post($"{AppInfo.ProductName} was updated", $"You now have version {UpdateService.CurrentVersion.ToString(3)}.", False)
            AppLog.Info("Running the updated version " & UpdateService.CurrentVersion.ToString(3))
        End If

        '' A minute in, while the app is still settling down, sweep up the old files.
        Dim timer As New System.Windows.Forms.Timer() With {.Interval = 60 * 1000}
        ' The Windows Forms timer ticks on the UI thread; stopping and disposing it in the first
        ' tick makes it fire once, and the cleanup runs on the thread pool.
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   timer.Dispose()
                                   Task.Run(Sub() UpdateService.CleanUp())
                               End Sub
        timer.Start()
    End Sub

    '''<summary>Check for updates in the background, when the app is due for it.</summary>
    Public Shared Async Sub CheckInBackground()
        ' Returns when another check, offer or install is underway, or when UpdateService reports
        ' that no automatic check is due.
        If _busy OrElse Not UpdateService.IsAutomaticCheckDue Then Return

        _busy = True
        Try
            Dim result = Await UpdateService.CheckAsync(CancellationToken.None)
            ' A found version whose three-part form, e.g. 2.4.1, equals the stored SkippedVersion
            ' is ignored, and the offered update is then left unchanged.
            If result.Update IsNot Nothing AndAlso result.Update.Version.ToString(3) <> Settings.SkippedVersion Then
                SetAvailable(result.Update)
                ' The notification opens the offer later with no owner; ShowOffer returns without
                ' showing anything if another check or dialog is busy by then.
                Notifier.PostUpdateAvailable(result.Update.Version.ToString(3), Sub() ShowOffer(result.Update, Nothing))
            End If
        Catch ex As Exception
            ' Background failures are only logged; nothing is shown to the user.
            AppLog.Caught(ex)
        Finally
            _busy = False
        End Try
    End Sub

End Class
