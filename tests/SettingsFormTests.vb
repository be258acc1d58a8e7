''' <summary>What the Settings window does, run through the form itself.</summary>
Public Class SettingsFormTests

    <Fact>
    Public Sub RefreshNowShowsTheCountAgainAfterAnUnchangedRescan()
        ' A folder with a unique name holding one empty shortcut, so the count should read 1.
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "LfsRefresh-" & Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(dir, "Editor.lnk"), "")
        AppCatalog.ProgramFoldersOverride = {dir}
        Using scratch As New ScratchRegistry(), form As New SettingsForm()
            Try
                ' Creating the form installs the UI thread's context, which the catalogue posts its results to.
                AppCatalog.Start()
                form.Show()
                Dim countLabel = All(form).OfType(Of Label)().Single(Function(l) l.Text.Contains("installed apps"))
                ' Pump returns whether the condition held within 20, so the assert fails if the
                ' first scan never reports.
                Assert.True(Pump(Function() countLabel.Text = "1 installed apps found.", 20))

                Dim refresh = All(form).OfType(Of Button)().Single(Function(b) b.Text = "Re&fresh Now")
                Dim page As Control = refresh
                ' Walks up the parents to the tab page holding the button; the loop relies on the
                ' button sitting on some tab page.
                While TypeOf page IsNot TabPage
                    page = page.Parent
                End While
                ' That tab is selected so the button is on the page being shown when it is
                ' clicked.
                DirectCast(page.Parent, TabControl).SelectedTab = DirectCast(page, TabPage)
                refresh.PerformClick()
                ' The label changes as soon as the click is handled, before the rescan ends.
                Assert.StartsWith("Looking for installed apps", countLabel.Text)

                ' The same count must appear again even though the rescan found nothing new.
                Assert.True(Pump(Function() countLabel.Text = "1 installed apps found.", 20))
            Finally
                AppCatalog.Stop()
                AppCatalog.ProgramFoldersOverride = Nothing
                Directory.Delete(dir, True)
            End Try
        End Using
    End Sub

End Class
