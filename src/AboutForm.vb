''' <summary>
''' The About window: the app's icon, name, version and copyright, and links to its pages,
''' built from the shared <see cref="DialogKit"/> pieces.
''' </summary>
Public Class AboutForm
    Inherits Form

    Public Sub New()
        DialogKit.SetupDialog(Me, "About " & AppInfo.ProductName)
        Dim iconPx = LogicalToDeviceUnits(48)
        Dim bitmap = AppInfo.AppBitmap(iconPx)
        Dim bold As New Font(Font, FontStyle.Bold)
        ' The window owns the bitmap and the bold font; neither control disposes them.
        AddHandler Disposed,
            Sub()
                bitmap.Dispose()
                bold.Dispose()
            End Sub
        Dim picture As New PictureBox() With {
            .Image = bitmap, .Size = New Size(iconPx, iconPx),
            .SizeMode = PictureBoxSizeMode.CenterImage, .Margin = New Padding(0, 0, 12, 0),
            .Anchor = AnchorStyles.Top, .AccessibleName = "Icon",
            .AccessibleRole = System.Windows.Forms.AccessibleRole.Graphic}
        Dim title As New Label() With {.Text = AppInfo.ProductName, .AutoSize = True, .Font = bold}

        ' Name, version and copyright first, then one link a line.
        Dim info As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.TopDown, .AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
        info.Controls.Add(title)
        info.Controls.Add(New Label() With {.Text = $"Version {AppInfo.VersionText} ({AppInfo.Architecture})", .AutoSize = True})
        info.Controls.Add(New Label() With {.Text = AppInfo.Copyright, .AutoSize = True, .Margin = New Padding(3, 0, 3, 12)})
        info.Controls.Add(Link($"{AppInfo.ProductName} website", AppInfo.WebsiteUrl))
        info.Controls.Add(Link("Help and how-to", AppInfo.HelpUrl))
        info.Controls.Add(Link("Contact support", AppInfo.SupportUrl))
        info.Controls.Add(Link("Privacy", AppInfo.PrivacyUrl))
        info.Controls.Add(Link("Wellatec", AppInfo.CompanyUrl))
        info.Controls.Add(Link("Launchlind, the apps menu for the Mac", AppInfo.LaunchlindUrl))

        Dim grid = DialogKit.NewGrid()
        grid.RowCount = 1
        grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        grid.Controls.Add(picture, 0, 0)
        grid.Controls.Add(info, 1, 0)

        ' A window shown without ShowDialog does not close on a DialogResult, so OK closes it.
        Dim okButton = DialogKit.NewButton("OK", DialogResult.OK)
        AddHandler okButton.Click, Sub() Close()
        DialogKit.AddRow(grid, Nothing, DialogKit.ButtonRow(okButton))
        Controls.Add(grid)
        AcceptButton = okButton
        CancelButton = okButton
        ResumeLayout()
    End Sub

    Private Shared Function Link(text As String, url As String) As LinkLabel
        Dim label As New LinkLabel() With {.Text = text, .AutoSize = True}
        AddHandler label.LinkClicked, Sub() Launcher.OpenUrl(url)
        Return label
    End Function

End Class
