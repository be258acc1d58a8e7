Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Plain-text diagnostics log used to inspect problems. Records the handled,
''' expected conditions of the app alongside the real errors, so when something
''' goes wrong the trail leads unambiguously to the cause.
''' </summary>
Public NotInheritable Class AppLog

	''' <summary>
	''' 512 * 1024 = 524,288 bytes. Size is checked before each write, so the file can pass this
	''' by one entry.
	''' </summary>
	Private Const MaxBytes As Long = 512 * 1024

	Private Shared _headerWritten As Boolean
	Private Shared ReadOnly Gate As New Object
	''' <summary>
	''' Maps a call site to the UTC time it was last logged; used to throttle Caught.
	''' </summary>
	Private Shared ReadOnly LastBySite As New Dictionary(Of String, Date)

	Private Sub New()
	End Sub

	Public Shared ReadOnly Property Folder As String
		Get
			Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
					"Wellatec", "Launch From Systray", "Logs")
		End Get
	End Property

	Public Shared ReadOnly Property FilePath As String
		Get
			Return Path.Combine(Folder, "LaunchFromSystray.log")
		End Get
	End Property

	''' <summary>
	''' Records routine application information, so a log trace always shows
	''' whether and when the app did launch.
	''' </summary>
	Public Shared Sub Info(message As String)
		Write("INFO   ", message)
	End Sub

	''' <summary>
	''' Records a problem that the app handled in a controlled way
	''' (tolerated, or recovered from): the trail of an issue that otherwise
	''' wouldn't be visible. Identical conditions from the same spot are
	''' recorded only once every few minutes, so a repeating glitch stays
	''' diagnosable without flooding the log.
	''' </summary>
	Public Shared Sub Caught(ex As Exception,
			<CallerMemberName> Optional member As String = "",
			<CallerFilePath> Optional file As String = "",
			<CallerLineNumber> Optional line As Integer = 0)
		If ex Is Nothing Then Return
		Try
			' The key is only the file name and line. Different exceptions from the same line
			' share one 10-minute window.
			Dim site = $"{Path.GetFileName(file)}:{line}"
			SyncLock Gate
				Dim last As Date
				If LastBySite.TryGetValue(site, last) AndAlso
						(DateTime.UtcNow - last).TotalMinutes < 10 Then Return
				' Past 2000 sites the whole map is cleared, so memory stays bounded at the
				' cost of resetting every throttle.
				If LastBySite.Count > 2000 Then LastBySite.Clear()
				LastBySite(site) = DateTime.UtcNow
			End SyncLock
			Write("HANDLED", $"{site} {member}: {ex.GetType().Name}: {ex.Message}")
		Catch
		End Try
	End Sub

	''' <summary>
	''' Records a problem in the app.
	''' </summary>
	Public Shared Sub [Error](ex As Exception, Optional context As String = Nothing)
		If ex Is Nothing Then Return
		' Unlike Caught, this writes the full exception text including the stack trace.
		Write("ERROR  ", (If(context IsNot Nothing, context & ": ", "")) & ex.ToString)
	End Sub

	''' <summary>
	''' Records a fatal error in the app; it is certainly about to quit now.
	''' </summary>
	Public Shared Sub Fatal(ex As Exception)
		' A null exception is still recorded.
		Write("FATAL  ", If(ex?.ToString, "Unknown problem"))
	End Sub

	Private Shared Sub Write(level As String, message As String)
		Try
			SyncLock Gate
				Directory.CreateDirectory(Folder)
				Dim logPath = FilePath
				Dim info As New FileInfo(logPath)
				' Only one older generation is kept. The previous file is deleted first
				' because File.Move fails when the target exists.
				If info.Exists AndAlso info.Length > MaxBytes Then
					Dim previous = Path.Combine(Folder, "LaunchFromSystray.1.log")
					File.Delete(previous)
					File.Move(logPath, previous)
				End If
				Dim sb As New StringBuilder
				If Not _headerWritten Then
					_headerWritten = True
					' The blank line separates runs within the appended file.
					sb.AppendLine()
					sb.AppendLine($"=== {AppInfo.ProductName} {AppInfo.VersionText} ({RuntimeInformation.ProcessArchitecture}) started {DateTime.Now:yyyy-MM-dd HH:mm:ss} on {RuntimeInformation.OSDescription}, {RuntimeInformation.FrameworkDescription}")
				End If
				' Each level string is seven characters wide, so the columns line up.
				sb.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")).Append(" ").Append(level).
						Append(" [").Append(Threading.Thread.CurrentThread.ManagedThreadId).Append("] ").
						AppendLine(message)
				File.AppendAllText(logPath, sb.ToString, Encoding.UTF8)
			End SyncLock
		Catch
		End Try
	End Sub

End Class
