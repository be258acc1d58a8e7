Imports Microsoft.Win32

''' <summary>
''' Preference storage: one registry key, typed accessors. Every property lives here together
''' with its default so consumers never hard-code one, and so the registry layout stays in a
''' single auditable file.
''' </summary>
''' <remarks>
''' Values are stored as REG_DWORD (numeric), REG_SZ (free text) or REG_MULTI_SZ (lists).
''' </remarks>
Public NotInheritable Class Settings

    Private Sub New()
    End Sub

    ''' <summary>Full path under HKEY_CURRENT_USER - every preference read/write lands here.</summary>
    Public Shared ReadOnly Property KeyPath As String
        Get
            ' Every value lives in the "Settings" subkey under HKCU. Reads never create it; only
            ' Write does.
            Return AppInfo.RegistryPath & "\Settings"
        End Get
    End Property

    ' ---- change notification --------------------------------------------------------------

    ''' <summary>Raised by <see cref="RaiseChanged"/> after preferences were written.</summary>
    Public Shared Event Changed As EventHandler

    ''' <summary>Raise <see cref="Changed"/> so listeners pick up the written preferences.</summary>
    Public Shared Sub RaiseChanged()
        ' Setters do not raise this; it fires only when RaiseChanged is called. Sender is always
        ' Nothing.
        RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub

    ' ---- typed primitives -----------------------------------------------------------------

    Private Shared Function ReadInt(name As String, fallback As Integer) As Integer
        Try
            ' A missing key or value leaves raw as Nothing, which gives the fallback.
            Using key = Registry.CurrentUser.OpenSubKey(KeyPath)
                Dim raw = key?.GetValue(name)
                ' A REG_DWORD comes back as Integer.
                If TypeOf raw Is Integer Then Return CInt(raw)
                Dim parsed As Integer
                ' A REG_SZ of "42" reads as 42. Unparsable text such as "abc" gives the fallback.
                If raw IsNot Nothing AndAlso Integer.TryParse(raw.ToString(), parsed) Then Return parsed
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return fallback
    End Function

    Private Shared Function ReadString(name As String, fallback As String) As String
        Try
            Using key = Registry.CurrentUser.OpenSubKey(KeyPath)
                Dim raw = key?.GetValue(name)
                ' Any stored kind goes through ToString. An empty REG_SZ returns "", not the
                ' fallback.
                If raw IsNot Nothing Then Return raw.ToString()
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
        Return fallback
    End Function

    ' A failed write is logged and otherwise ignored.
    Private Shared Sub Write(name As String, value As Object, kind As RegistryValueKind)
        Try
            ' Opens the key writable, creating it on first write.
            Using key = Registry.CurrentUser.CreateSubKey(KeyPath, True)
                ' SetValue rejects a Nothing value. That throw lands in the catch like any other
                ' failure, and nothing is stored.
                key.SetValue(name, value, kind)
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    Private Shared Function ReadBool(name As String, fallback As Boolean) As Boolean
        ' Any nonzero number reads as True; for example, a stored 2 is True. The fallback travels
        ' as 1 or 0 so a missing value maps back to it.
        Return ReadInt(name, If(fallback, 1, 0)) <> 0
    End Function

    Private Shared Sub WriteBool(name As String, value As Boolean)
        ' Booleans are stored as DWORD 1 or 0.
        Write(name, If(value, 1, 0), RegistryValueKind.DWord)
    End Sub

    Private Shared Sub WriteInt(name As String, value As Integer)
        Write(name, value, RegistryValueKind.DWord)
    End Sub

    ' Enums persist as their numeric dword value (REG_DWORD). Reading validates against the
    ' enum's defined members so that values no longer defined fall back to the default
    ' rather than becoming an undefined enum value.
    Private Shared Function ReadEnum(Of T As Structure)(name As String, fallback As T) As T
        ' The fallback's number is the ReadInt default, so a missing value round-trips to the
        ' fallback.
        Dim number = ReadInt(name, Convert.ToInt32(fallback))
        ' A stored number that is not a defined member, for example 7 in a three-member enum,
        ' returns the fallback.
        If [Enum].IsDefined(GetType(T), number) Then Return CType([Enum].ToObject(GetType(T), number), T)
        Return fallback
    End Function

    ' ---- where the program is launched from -----------------------------------------------

    ''' <summary>Whether LaunchFromSystray is launched from the Taskbar or the Notification
    ''' Area of the system tray.</summary>
    Public Shared Property RunLocation As RunLocation
        Get
            ' Fully qualified because the property named RunLocation hides the enum type of the
            ' same name. The registry name is a literal, so renaming the property keeps the stored
            ' value.
            Return ReadEnum("RunLocation", LaunchFromSystray.RunLocation.NotificationArea)
        End Get
        Set
            WriteInt("RunLocation", Value)
        End Set
    End Property

    ' ---- how the system tray icon behaves -------------------------------------------------

    ''' <summary>How a left click on the tray icon behaves.</summary>
    Public Shared Property TrayClick As TrayClickAction
        Get
            Return ReadEnum(Of TrayClickAction)("TrayClickAction", TrayClickAction.ShowMenu)
        End Get
        Set
            WriteInt("TrayClickAction", Value)
        End Set
    End Property

    ''' <summary>Whether notifications are shown.</summary>
    Public Shared Property ShowNotifications As Boolean
        Get
            ' NameOf ties the value name to the property name. Renaming the property changes the
            ' value name, and values already stored are no longer read.
            Return ReadBool(NameOf(ShowNotifications), True)
        End Get
        Set
            WriteBool(NameOf(ShowNotifications), Value)
        End Set
    End Property

    ''' <summary>Which system-wide appearance mode (Light / Dark / System).</summary>
    Public Shared Property Appearance As AppearanceMode
        Get
            Return ReadEnum(Of AppearanceMode)(NameOf(Appearance), AppearanceMode.System)
        End Get
        Set
            WriteInt(NameOf(Appearance), Value)
        End Set
    End Property

    ''' <summary>The default action when the program is closed.</summary>
    Public Shared Property OnClose As CloseChoice
        Get
            Return ReadEnum(Of CloseChoice)(NameOf(OnClose), CloseChoice.Ask)
        End Get
        Set
            WriteInt(NameOf(OnClose), Value)
        End Set
    End Property

    ' ---- global hotkey (default Ctrl + Alt + Space) ---------------------------------------

    ''' <summary>Whether the system-wide menu hotkey is registered.</summary>
    Public Shared Property HotKeyEnabled As Boolean
        Get
            Return ReadBool(NameOf(HotKeyEnabled), False)
        End Get
        Set
            WriteBool(NameOf(HotKeyEnabled), Value)
        End Set
    End Property

    ''' <summary>The hotkey's modifiers (default 3 = MOD_ALT Or MOD_CONTROL).</summary>
    Public Shared Property HotKeyModifiers As Integer
        Get
            ' 3 is MOD_ALT (1) Or MOD_CONTROL (2). Unlike MenuIconSize, this is not range-checked.
            Return ReadInt(NameOf(HotKeyModifiers), 3)
        End Get
        Set
            WriteInt(NameOf(HotKeyModifiers), Value)
        End Set
    End Property

    ''' <summary>The hotkey's key (the virtual-key code of Keys.Space).</summary>
    Public Shared Property HotKeyKey As Keys
        Get
            ' Any stored integer is cast to Keys without validation.
            Return CType(ReadInt(NameOf(HotKeyKey), Keys.Space), Keys)
        End Get
        Set
            WriteInt(NameOf(HotKeyKey), Value)
        End Set
    End Property

    ' ---- how the menu is displayed --------------------------------------------------------

    ''' <summary>Whether icons are shown next to the menu entries.</summary>
    Public Shared Property ShowMenuIcons As Boolean
        Get
            Return ReadBool(NameOf(ShowMenuIcons), True)
        End Get
        Set
            WriteBool(NameOf(ShowMenuIcons), Value)
        End Set
    End Property

    ''' <summary>Size (in pixels) of the menu's icons. Default is 20px. The allowed values
    ''' are 16, 20, 24, and 32.</summary>
    Public Shared Property MenuIconSize As Integer
        Get
            Dim value = ReadInt(NameOf(MenuIconSize), 20)
            ' Values outside the list fall back to 20; for example, a stored 18 reads as 20.
            Return If({16, 20, 24, 32}.Contains(value), value, 20)
        End Get
        Set
            WriteInt(NameOf(MenuIconSize), Value)
        End Set
    End Property

    ''' <summary>The order of folders set to Use the Default Order.</summary>
    Public Shared Property DefaultSort As MenuSort
        Get
            Dim value = ReadEnum(Of MenuSort)(NameOf(DefaultSort), MenuSort.Manual)
            ' A stored or parsed UseDefault is shown as Manual.
            Return If(value = MenuSort.UseDefault, MenuSort.Manual, value)
        End Get
        Set
            WriteInt(NameOf(DefaultSort), Value)
        End Set
    End Property

    ';;;; Search ;;;;

    ''' <summary>Whether the menu search is enabled.</summary>
    Public Shared Property ShowSearch As Boolean
        Get
            Return ReadBool(NameOf(ShowSearch), False)
        End Get
        Set
            WriteBool(NameOf(ShowSearch), Value)
        End Set
    End Property

    ''' <summary>Whether the menu search as-you-type is enabled.</summary>
    Public Shared Property SearchAsYouType As Boolean
        Get
            Return ReadBool(NameOf(SearchAsYouType), True)
        End Get
        Set
            WriteBool(NameOf(SearchAsYouType), Value)
        End Set
    End Property

    ''' <summary>Where the menu's search box appears if enabled. The default is the Top of
    ''' the menu's list of items.</summary>
    Public Shared Property SearchAt As SearchPosition
        Get
            Return ReadEnum("SearchPosition", SearchPosition.Top)
        End Get
        Set
            WriteInt("SearchPosition", Value)
        End Set
    End Property

    ';;;; Linked Folders ;;;;

    ''' <summary>Whether Linked Folder contents include hidden files and folders by default.</summary>
    Public Shared Property LinkedFoldersShowHidden As Boolean
        Get
            Return ReadBool(NameOf(LinkedFoldersShowHidden), False)
        End Get
        Set
            WriteBool(NameOf(LinkedFoldersShowHidden), Value)
        End Set
    End Property

    ''' <summary>Whether Linked Folder contents are displayed with folders listed first then
    ''' files for all sort methods.</summary>
    Public Shared Property LinkedFoldersFoldersFirst As Boolean
        Get
            Return ReadBool(NameOf(LinkedFoldersFoldersFirst), True)
        End Get
        Set
            WriteBool(NameOf(LinkedFoldersFoldersFirst), Value)
        End Set
    End Property

    ' ---- where Installed Apps appear ------------------------------------------------------

    ''' <summary>How the "Installed Apps" section appears: at the root menu, in a submenu, or hidden.</summary>
    Public Shared Property InstalledApps As InstalledAppsPlacement
        Get
            Return ReadEnum("InstalledAppsPlacement", InstalledAppsPlacement.Submenu)
        End Get
        Set
            WriteInt("InstalledAppsPlacement", Value)
        End Set
    End Property

    ''' <summary>Whether the "Installed Apps" root submenu separates items into "Apps" and
    ''' secondary folders (such as control panel and tools) or simply sends all programs
    ''' to the Apps submenu.</summary>
    Public Shared Property Grouping As InstalledAppsGrouping
        Get
            Return ReadEnum("InstalledAppsGrouping", InstalledAppsGrouping.Simple)
        End Get
        Set
            WriteInt("InstalledAppsGrouping", Value)
        End Set
    End Property

    ' ---- where System Folders appear ------------------------------------------------------

    ''' <summary>Which System Folders are shown in the menu.</summary>
    <CodeAnalysis.SuppressMessage("Reliability", "CA2227:Collection properties should be read only", Justification:="<Pending>")>
    Public Shared Property SystemFolders As List(Of SystemFolder)
        Get
            Dim result As New List(Of SystemFolder)
            ' Stored as comma-separated member names. Blank tokens and surrounding spaces are
            ' dropped.
            For Each token In ReadString("SystemFolders", "").Split(","c,
                StringSplitOptions.RemoveEmptyEntries).Select(Function(t) t.Trim())
                Dim folder As SystemFolder
                ' TryParse also accepts numeric text such as "99", so IsDefined filters out
                ' undefined numbers. Unknown names and repeats are skipped, and the stored order
                ' is kept.
                If [Enum].TryParse(token, True, folder) AndAlso [Enum].IsDefined(GetType(SystemFolder), folder) AndAlso Not result.Contains(folder) Then result.Add(folder)
            Next
            Return result
        End Get
        Set
            ' Nothing writes "", which reads back as an empty list. String.Join writes member
            ' names, not numbers.
            Write("SystemFolders", String.Join(",", If(Value, New List(Of SystemFolder)()).Distinct()), RegistryValueKind.String)
        End Set
    End Property

    ''' <summary>Where the System Folders appear: at the menu or in a submenu.</summary>
    Public Shared Property SystemFoldersAt As SystemFoldersPlacement
        Get
            Return ReadEnum(Of SystemFoldersPlacement)("SystemFoldersPlacement", SystemFoldersPlacement.Submenu)
        End Get
        Set
            WriteInt("SystemFoldersPlacement", Value)
        End Set
    End Property

    ''' <summary>Whether the System Folders are shown in submenus for their contents or
    ''' opened in their Windows app instead.</summary>
    Public Shared Property SystemFoldersShowContents As Boolean
        Get
            Return ReadBool(NameOf(SystemFoldersShowContents), True)
        End Get
        Set
            WriteBool(NameOf(SystemFoldersShowContents), Value)
        End Set
    End Property

    ''' <summary>Whether the Manager suggests new installed programs for "Installed Apps".</summary>
    Public Shared Property SuggestNewApps As Boolean
        Get
            Return ReadBool(NameOf(SuggestNewApps), True)
        End Get
        Set
            WriteBool(NameOf(SuggestNewApps), Value)
        End Set
    End Property

    ''' <summary>The installed programs already known, stored as REG_MULTI_SZ (Nothing when
    ''' not stored yet).</summary>
    Public Shared Property KnownApps As String()
        Get
            Try
                Using key = Registry.CurrentUser.OpenSubKey(KeyPath)
                    ' Nothing means never stored, or stored as another kind. An empty array means
                    ' stored but empty.
                    Return TryCast(key?.GetValue("KnownApps"), String())
                End Using
            Catch ex As Exception
                AppLog.Caught(ex)
                Return Nothing
            End Try
        End Get
        Set
            ' Nothing is written as an empty array, so afterwards the getter returns an empty
            ' array, not Nothing.
            Write("KnownApps", If(Value, Array.Empty(Of String)()), RegistryValueKind.MultiString)
        End Set
    End Property

    ''' <summary>Whether store packages are included in the "Installed Apps" list.</summary>
    Public Shared Property IncludeStoreApps As Boolean
        Get
            Return ReadBool(NameOf(IncludeStoreApps), True)
        End Get
        Set
            WriteBool(NameOf(IncludeStoreApps), Value)
        End Set
    End Property

    ' ---- Manager --------------------------------------------------------------------------

    ''' <summary>Whether the "Are you sure?" prompt before removing is skipped in the
    ''' Manager. </summary>
    Public Shared Property SkipRemoveConfirmation As Boolean
        Get
            Return ReadBool(NameOf(SkipRemoveConfirmation), False)
        End Get
        Set
            WriteBool(NameOf(SkipRemoveConfirmation), Value)
        End Set
    End Property

    ''' <summary>Whether we've asked the user if they want to add LaunchFromSystray to start
    ''' with Windows.</summary>
    Public Shared Property OfferedStartup As Boolean
        Get
            Return ReadBool(NameOf(OfferedStartup), False)
        End Get
        Set
            WriteBool(NameOf(OfferedStartup), Value)
        End Set
    End Property

    ''' <summary>The Manager window's position and size (screen coordinates), stored as
    ''' "x,y,width,height,maximized". Empty / malformed / off-screen values are treated as "remember
    ''' nothing" by the consumer.</summary>
    <CodeAnalysis.SuppressMessage("Reliability", "CA2227:Collection properties should be read only", Justification:="<Pending>")>
    Public Shared Property ManagerBounds As String
        Get
            Return ReadString(NameOf(ManagerBounds), "")
        End Get
        Set
            Write(NameOf(ManagerBounds), Value, RegistryValueKind.String)
        End Set
    End Property

    ''' <summary>The Manager's list/preview divider position in pixels from the left edge (0
    ''' = use the default layout).</summary>
    Public Shared Property ManagerSplitter As Integer
        Get
            ' 0 means no stored position; the consumer uses the default layout.
            Return ReadInt(NameOf(ManagerSplitter), 0)
        End Get
        Set
            WriteInt(NameOf(ManagerSplitter), Value)
        End Set
    End Property

    ''' <summary>The Manage Menu window's last view, stored as a View value.</summary>
    Public Shared Property ManagerView As Integer
        Get
            Return ReadInt(NameOf(ManagerView), View.Details)
        End Get
        Set
            WriteInt(NameOf(ManagerView), Value)
        End Set
    End Property

    ' ---- update checks --------------------------------------------------------------------

    ''' <summary>Whether LaunchFromSystray checks for updates once in a while (then proposes
    ''' the update if so desired). On by default.</summary>
    Public Shared Property AutomaticUpdateChecks As Boolean
        Get
            Return ReadBool(NameOf(AutomaticUpdateChecks), True)
        End Get
        Set
            WriteBool(NameOf(AutomaticUpdateChecks), Value)
        End Set
    End Property

    ''' <summary>When the last update check was done (or Nothing if that hasn't happened yet)
    ''' in UTC format.</summary>
    Public Shared Property LastUpdateCheck As Date?
        Get
            Dim stamp As Date
            ' RoundtripKind keeps the "Z" that the "o" format writes, so the value comes back as
            ' UTC. "" or unparsable text gives Nothing.
            If Date.TryParse(ReadString(NameOf(LastUpdateCheck), ""), Globalization.CultureInfo.InvariantCulture,
                             Globalization.DateTimeStyles.RoundtripKind, stamp) Then Return stamp.ToUniversalTime()
            Return Nothing
        End Get
        Set
            ' Nothing is stored as "", which reads back as Nothing.
            Write(NameOf(LastUpdateCheck), If(Value Is Nothing, "", Value.Value.ToUniversalTime().ToString("o",
                  Globalization.CultureInfo.InvariantCulture)), RegistryValueKind.String)
        End Set
    End Property

    ''' <summary>The version a user asked to skip (e.g. "1.4.1" - Empty string if no version
    ''' is being skipped).</summary>
    Public Shared Property SkippedVersion As String
        Get
            Return ReadString(NameOf(SkippedVersion), "")
        End Get
        Set
            ' Nothing is stored as "", meaning no version skipped.
            Write(NameOf(SkippedVersion), If(Value, ""), RegistryValueKind.String)
        End Set
    End Property

    ''' <summary>Optional override of the update source: a folder path or web address holding
    ''' update.json (empty = the default source).</summary>
    Public Shared Property UpdateSource As String
        Get
            ' Trimmed on read only; the setter stores the text as given.
            Return ReadString(NameOf(UpdateSource), "").Trim()
        End Get
        Set
            Write(NameOf(UpdateSource), If(Value, ""), RegistryValueKind.String)
        End Set
    End Property

    ';;;; back up ;;;;

    <CodeAnalysis.SuppressMessage("Reliability", "CA2227:Collection properties should be read only", Justification:="<Pending>")>
    Public Shared Property LastBackupFolder As String
        Get
            Return ReadString(NameOf(LastBackupFolder), "")
        End Get
        Set
            Write(NameOf(LastBackupFolder), Value, RegistryValueKind.String)
        End Set
    End Property

End Class
