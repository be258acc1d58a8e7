Imports System.Threading

''' <summary>
''' The first two tests answer the keep-running-or-quit dialog with a timer, so the blocking call
''' under test can return; the third drives the new-app toast through a posted activation.
''' </summary>
Public Class DialogTests

    ''' <summary>Acts on a dialog once one opens, from a timer that ticks inside its modal loop.</summary>
    Private Shared Function WhenDialogOpens(act As Action(Of Form)) As IDisposable
        ' A WinForms timer ticks on the UI thread's message loop, so it keeps firing while a modal
        ' dialog blocks the test's call, checking every 200 ms.
        Dim timer As New System.Windows.Forms.Timer() With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = OpenDialog()
                                   If dialog Is Nothing Then Return
                                   ' Stopped before acting, so a tick that comes while act runs
                                   ' cannot act on the same dialog a second time.
                                   timer.Stop()
                                   act(dialog)
                               End Sub
        timer.Start()
        ' Returned as IDisposable so the test's Using stops and disposes the timer, even when no
        ' dialog ever opened.
        Return timer
    End Function

    <Fact>
    Public Sub RememberedChoiceAnswersWithoutAsking()
        ' A dialog shown by mistake is closed, which answers Cancel.
        Using scratch As New ScratchRegistry(), answer = WhenDialogOpens(Sub(f) f.Close())
            ' With a remembered choice no dialog should appear; if one does, the handler closes
            ' it, the result is Cancel instead of Abort or Retry, and the assert fails.
            Settings.OnClose = CloseChoice.Quit
            Assert.Equal(DialogResult.Abort, Controller().AskKeepRunningOrQuit(Nothing, False))
            Settings.OnClose = CloseChoice.KeepRunning
            Assert.Equal(DialogResult.Retry, Controller().AskKeepRunningOrQuit(Nothing, True))
        End Using
    End Sub

    <Fact>
    Public Sub KeepRunningWithRememberTickedIsRemembered()
        Using scratch As New ScratchRegistry(), answer = WhenDialogOpens(Sub(f)
                                                                             ' The dialog's only check box is the remember
                                                                             ' option; it is ticked before the click, so the
                                                                             ' chosen answer is stored in Settings.OnClose.
                                                                             f.Controls.OfType(Of CheckBox)().Single().Checked = True
                                                                             f.Controls.OfType(Of Button)().First(Function(b) b.Text.StartsWith("Run in the System Tray")).PerformClick()
                                                                         End Sub)
            Assert.Equal(DialogResult.Retry, Controller().AskKeepRunningOrQuit(Nothing, False))
            Assert.Equal(CloseChoice.KeepRunning, Settings.OnClose)
        End Using
    End Sub

    <Fact>
    Public Sub NewAppToastAddPutsTheAppIntoTheLibrary()
        Dim app As New CatalogApp With {.Name = "Test Editor", .Key = "start:Test Editor.lnk", .Target = Path.Combine(Path.GetTempPath(), "Test Editor.lnk")}
        AppCatalog.Root = New CatalogFolder()
        AppCatalog.Root.Apps.Add(app)
        ' Kept so the Finally block can put back the context that other tests run under.
        Dim before = SynchronizationContext.Current
        Using New ScratchRegistry()
            ' The toast's activation comes off the UI thread and is posted to the context
            ' Initialize captures.
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            Try
                Notifier.Initialize()
                Notifier.PostNewApp(app)
                ' The toast is taken to be the last open form; clicking its Add button sets off
                ' the activation that is posted to the captured context.
                Application.OpenForms.Cast(Of Form)().Last().Controls.OfType(Of Button)().First(Function(b) b.Text = "Add to Menu").PerformClick()
                ' Pump runs messages until the posted work has put an item into the library.
                Pump(Function() LibraryStore.Library.Root.AllItems().Any())
                Assert.Equal(app.Target, LibraryStore.Library.Root.AllItems().Single().Path)
            Finally
                For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                    f.Close()
                Next
                SynchronizationContext.SetSynchronizationContext(before)
                ' Run again under the restored context, so the notifier no longer holds the
                ' context installed for this test.
                Notifier.Initialize()
            End Try
        End Using
    End Sub

End Class
