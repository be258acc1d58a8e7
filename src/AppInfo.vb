Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Holds only shared members; the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class AppInfo

	Public Const AppUserModelId As String = "Wellatec.LaunchFromSystray"
	Public Const DefaultRegistryPath As String = "Software\Wellatec\Launch From Systray"
	Public Shared Property RegistryPath As String = DefaultRegistryPath
	Public Const ProductSlug As String = "launch-from-systray"

	Public Const CompanyUrl As String = "https://wellatec.example/"
	Public Const WebsiteUrl As String = "https://wellatec.example/software/windows/launch-from-systray/"
	Public Const HelpUrl As String = "https://wellatec.example/kb/launch-from-systray/"
	Public Const SupportUrl As String = "https://wellatec.example/support/product/launch-from-systray/"
	Public Const PrivacyUrl As String = "https://wellatec.example/legal/software/launch-from-systray/privacy/"
	Public Const LaunchlindUrl As String = "https://wellatec.example/software/macos/launchlind/"

	' Update-check keys. The app id and the feed must match the update
	' service's configuration, so change both sides together.
	Public Const UpdateAppId As String = "launch-from-systray-windows"
	Public Const UpdateFeedUrl As String = "https://cdn.wellatec.example/software/launch-from-systray-windows/update/"

	' Topic pages on the Knowledge Base.
	Public Const HelpUpdates As String = HelpUrl + "updates/"
	Public Const HelpGettingStarted As String = HelpUrl + "getting-started/"
	Public Const HelpOrganizing As String = HelpUrl + "organize-your-menu/"
	Public Const HelpInstalledApps As String = HelpUrl + "installed-apps/"
	Public Const HelpFolderLinks As String = HelpUrl + "folders-and-folder-links/"
	Public Const HelpSearchAndShortcuts As String = HelpUrl + "search-and-keyboard-shortcuts/"
	Public Const HelpTrayAndTaskbar As String = HelpUrl + "system-tray-and-taskbar/"
	Public Const HelpBackup As String = HelpUrl + "backup-and-restore/"
	Public Const HelpAccessibility As String = HelpUrl + "accessibility/"
	Public Const HelpTroubleshooting As String = HelpUrl + "troubleshooting/"

	Private Shared _icon As Drawing.Icon

	Private Sub New()
	End Sub

	''' <summary>
	''' False when another assembly is the entry point, or when there is no managed entry
	''' assembly.
	''' </summary>
	Public Shared ReadOnly Property IsTheApp As Boolean
		Get
			Return Reflection.Assembly.GetEntryAssembly Is GetType(AppInfo).Assembly
		End Get
	End Property

	Public Shared ReadOnly Property ProductName As String
		Get
			Dim attr As Reflection.AssemblyProductAttribute =
					GetType(AppInfo).Assembly.GetCustomAttribute(Of Reflection.AssemblyProductAttribute)
			' An empty product attribute counts as missing and falls back to the built-in
			' name.
			If attr IsNot Nothing AndAlso attr.Product.Length > 0 Then Return attr.Product
			Return "Launch From Systray"
		End Get
	End Property

	Public Shared ReadOnly Property VersionText As String
		Get
			Dim version As Version = GetType(AppInfo).Assembly.GetName().Version
			If version Is Nothing Then Return "2.0"
			Return $"{version.Major}.{version.Minor}.{Math.Max(0, version.Build)}"
		End Get
	End Property

	Public Shared ReadOnly Property Copyright As String
		Get
			Dim attr As Reflection.AssemblyCopyrightAttribute =
					GetType(AppInfo).Assembly.GetCustomAttribute(Of Reflection.AssemblyCopyrightAttribute)()
			Return If(attr?.Copyright, "© Wellatec SRL")
		End Get
	End Property

	Public Shared ReadOnly Property ExecutablePath As String
		Get
			Return If(Reflection.Assembly.GetEntryAssembly()?.Location, Application.ExecutablePath)
		End Get
	End Property

	Public Shared ReadOnly Property Architecture As String
		Get
			' Every architecture other than Arm64 is reported as "x64".
			Return If(RuntimeInformation.ProcessArchitecture = Runtime.InteropServices.Architecture.Arm64, "arm64", "x64")
		End Get
	End Property

	''' <summary>
	''' The application icon. Taken from the embedded resource (the same icon
	''' Windows shows for the executable); the stock system application icon is
	''' only a last resort.
	''' </summary>
	Public Shared Function AppIcon() As Drawing.Icon
		' Built once and cached, so later calls return the same instance.
		If _icon Is Nothing Then
			Try
				Using stream = GetType(AppInfo).Assembly.GetManifestResourceStream("AppIcon.ico")
					If stream IsNot Nothing Then _icon = New Drawing.Icon(stream)
				End Using
			Catch ex As Exception
				' A resource failure is logged and falls through to the system icon.
				AppLog.Caught(ex)
			End Try
			' The clone gives this class its own Icon rather than the shared SystemIcons
			' object.
			If _icon Is Nothing Then _icon = DirectCast(SystemIcons.Application.Clone, Drawing.Icon)
		End If
		Return _icon
	End Function

	''' <summary>
	''' The embedded application icon rendered at `size`, the best-fitting
	''' image when the platform supports multi-size icons.
	''' </summary>
	Public Shared Function AppIcon(size As Integer) As Drawing.Icon
		Try
			Using stream = GetType(AppInfo).Assembly.GetManifestResourceStream("AppIcon.ico")
				' The icon picks the closest image the resource holds for this size.
				If stream IsNot Nothing Then Return New Drawing.Icon(stream, size, size)
			End Using
		Catch ex As Exception
			AppLog.Caught(ex)
		End Try
		' If the resource is missing or unreadable, this returns a copy of the cached icon, so a
		' caller that disposes it, as AppBitmap does, leaves the cached one intact.
		Return DirectCast(AppIcon().Clone, Drawing.Icon)
	End Function

	''' <summary>
	''' The embedded application icon as square bitmap, for raster UI.
	''' The caller owns the returned bitmap and must dispose of it.
	''' </summary>
	Public Shared Function AppBitmap(size As Integer) As Drawing.Bitmap
		Try
			Using icon = AppIcon(size)
				Dim bmp = icon.ToBitmap
				' If the chosen image is not exactly the requested size, it is scaled. For
				' example, a 32-pixel image for a request of 20 is scaled to 20.
				If bmp.Width = size Then Return bmp
				Dim scaled = IconTools.Scale(bmp, size)
				bmp.Dispose()
				Return scaled
			End Using
		Catch ex As Exception
			AppLog.Caught(ex)
			' On failure this returns a blank bitmap of the requested size, which the caller
			' still owns.
			Return New Drawing.Bitmap(size, size)
		End Try
	End Function

End Class
