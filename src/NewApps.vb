Public NotInheritable Class NewApps

    Private Sub New()
    End Sub

    Private Const MostAtOnce As Integer = 3  ' more than this and we just post a collected "apps installed" notification
    Private Const QuietAbove As Integer = 10 ' more new apps than this at once are not suggested at all

    ' Remembers the apps seen so far and suggests the newly installed ones
    ' that aren't on the menu or hidden.
    Public Shared Sub OnCatalogChanged()
        Try
            Dim visibleApps = AppCatalog.SimpleAppsSorted()
            ' An empty catalog changes nothing: the saved list is left as is and nothing is
            ' suggested.
            If visibleApps.Count = 0 Then Return

            Dim knownBefore As String() = Settings.KnownApps
            ' App keys are compared case-insensitively everywhere here.
            Dim known = New HashSet(Of String)(If(knownBefore, Array.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
            Dim newlyVisible = visibleApps.Where(Function(a) Not known.Contains(a.Key)).ToList()
            known.UnionWith(visibleApps.Select(Function(a) a.Key))
            Dim visibleKeys = New HashSet(Of String)(visibleApps.Select(Function(a) a.Key), StringComparer.OrdinalIgnoreCase)
            ' Saved the first time, and again only when the set's size changed.
            If knownBefore Is Nothing OrElse known.Count <> knownBefore.Length Then
                ' Keys still visible sort first, so the 4000-key cap drops apps that are no longer
                ' visible before any current one.
                Settings.KnownApps = known.OrderByDescending(Function(k) visibleKeys.Contains(k)).
                    Take(4000).ToArray()
            End If

            ' Without a saved list yet, the apps already installed don't count
            ' as new.
            If knownBefore Is Nothing Then Return
            ' A burst of more than QuietAbove apps is remembered but never suggested.
            If Not Settings.SuggestNewApps OrElse
               newlyVisible.Count = 0 OrElse newlyVisible.Count > QuietAbove Then Return

            Dim onMenu = New HashSet(Of String)(
                LibraryStore.Library.Root.AllItems().Select(Function(i) If(i.Path, "")),
                StringComparer.OrdinalIgnoreCase)
            Dim hiddenApps = New HashSet(Of String)(LibraryStore.Library.HiddenInstalledApps,
                                                    StringComparer.OrdinalIgnoreCase)
            ' On-menu items are matched by target path, hidden apps by key.
            Dim fresh = newlyVisible.Where(Function(a) Not onMenu.Contains(a.Target) AndAlso Not hiddenApps.Contains(a.Key)).ToList()
            If fresh.Count = 0 Then Return

            AppLog.Info($"New apps installed: {String.Join(", ", fresh.Select(Function(a) a.Name))}")
            If fresh.Count <= MostAtOnce Then
                For Each app In fresh
                    Notifier.PostNewApp(app)
                Next
            Else
                ' one summary notification instead of one per app
                Notifier.PostNewApps(fresh.Count)
            End If
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ' Adds the app to the top of the menu, unless an item on the menu
    ' already points at its target.
    Public Shared Sub AddToMenu(appKey As String)
        Try
            Dim app = AppCatalog.FindByKey(appKey)
            If app Is Nothing Then Return

            Dim root = LibraryStore.Library.Root
            ' Matched on path ignoring case, so adding twice leaves one item.
            If root.AllItems().Any(Function(i) String.Equals(i.Path, app.Target, StringComparison.OrdinalIgnoreCase)) Then Return

            LibraryEditing.AddItems(root, {app.ToLibraryItem()}, True, Nothing)
            LibraryStore.MarkChanged()
            Notifier.Post($"""{app.Name}"" was added to your menu", "Move it into a folder, rename it or change its icon in Manage Menu.", False)
        Catch ex As Exception
            AppLog.Error(ex, "Adding a new app to the menu")
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a folder for the app. An unknown key is ignored and errors are logged.
    ''' </summary>
    Public Shared Sub AddToFolder(appKey As String)
        Try
            Dim app = AppCatalog.FindByKey(appKey)
            If app Is Nothing Then Return
            ItemActions.AddToMenuFolder(MenuTarget.ForApp(app), Nothing)
        Catch ex As Exception
            AppLog.Error(ex, "Adding a new app to a folder")
        End Try
    End Sub

End Class
