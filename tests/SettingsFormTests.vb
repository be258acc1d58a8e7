''' <summary>Settings window jobs that run through the form itself.</summary>
Public Class SettingsFormTests

    <Fact>
    Public Sub RefreshNowShowsTheCountAgainAfterAnUnchangedRescan()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "LfsRefresh-" & Guid.NewGuid().ToString("N"))).FullName
        File.WriteAllText(Path.Combine(dir, "Editor.lnk"), "")
        AppCatalog.ProgramFoldersOverride = {dir}
        Using scratch As New ScratchRegistry(), form As New SettingsForm()
            Try
                ' Creating the form installs the UI thread's context, which the catalogue posts its results to.
                AppCatalog.Start()
                form.Show()
                Dim count = All(form).OfType(Of Label)().Single(Function(l) l.Text.Contains("installed apps"))
                Assert.True(PumpUntil(Function() count.Text = "1 installed apps found."))

                Dim refresh = All(form).OfType(Of Button)().Single(Function(b) b.Text = "Re&fresh Now")
                Dim page As Control = refresh
                While TypeOf page IsNot TabPage
                    page = page.Parent
                End While
                DirectCast(page.Parent, TabControl).SelectedTab = DirectCast(page, TabPage)
                refresh.PerformClick()
                Assert.StartsWith("Looking for installed apps", count.Text)

                Assert.True(PumpUntil(Function() count.Text = "1 installed apps found."))
            Finally
                AppCatalog.Stop()
                AppCatalog.ProgramFoldersOverride = Nothing
                Directory.Delete(dir, True)
            End Try
        End Using
    End Sub

    Private Shared Function All(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    Private Shared Function PumpUntil(done As Func(Of Boolean)) As Boolean
        Dim deadline = Date.UtcNow.AddSeconds(20)
        While Not done() AndAlso Date.UtcNow < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return done()
    End Function

End Class
