Imports System.Windows.Forms

''' <summary>
'''   Back Up / Restore / Reset All — the guarded drivers behind the
'''   Backup page of Settings and the File menu of Manage Menu. Restore and Reset ask for confirmation first, since
'''   they replace the current settings. The file dialogs open in the remembered
'''   <see cref="Settings.LastBackupFolder"/>, and success is reported via
'''   notifications. The callers pass their own form as the owner, so the
'''   dialogs centre on it.
''' </summary>
Public NotInheritable Class BackupActions

    Private Sub New()
    End Sub

    ''' <summary>The folder the next dialog should open in: the last one used, when it still exists.</summary>
    Private Shared Function StartFolder() As String
        Dim remembered As String = Settings.LastBackupFolder
        ' Any probe result other than Exists, such as a removed drive or an unreachable share,
        ' falls back to Documents, so the dialog never opens on a folder that is gone.
        If Not String.IsNullOrEmpty(remembered) AndAlso SafeIO.Probe(remembered, 1500) = PathState.Exists Then Return remembered
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    End Function

    ''' <summary>Save the current settings to a dated .reg, remembering the folder for next time.</summary>
    Public Shared Sub BackUp(owner As IWin32Window)
        Using dlg As New SaveFileDialog With {
            .Title = "Back Up Settings",
            .Filter = "Registration files (*.reg)|*.reg",
            .FileName = SettingsBackup.DefaultFileName(),
            .InitialDirectory = StartFolder(),
            .OverwritePrompt = True,
            .AddExtension = True,
            .DefaultExt = "reg"}
            ' Cancelling returns quietly, with no notification and no error message.
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return
            Try
                ' The folder is remembered before the export runs, so it is kept even when the
                ' export then fails.
                Settings.LastBackupFolder = IO.Path.GetDirectoryName(dlg.FileName)
                SettingsBackup.Export(dlg.FileName)
                Notifier.Post("Settings backed up", dlg.FileName, True)
            Catch ex As Exception
                AppLog.Caught(ex, "BackUp")
                MessageBox.Show(owner, "The backup couldn’t be saved." & Environment.NewLine & ex.Message,
                                AppInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>Restore settings from a .reg after confirming. Returns whether anything actually changed.</summary>
    Public Shared Function Restore(owner As IWin32Window) As Boolean
        Using dlg As New OpenFileDialog With {
            .Title = "Restore Settings",
            .Filter = "Registration files (*.reg)|*.reg|All files (*.*)|*.*",
            .InitialDirectory = StartFolder(),
            .CheckFileExists = True}
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return False
            ' Button2 makes No the default, so pressing Enter does not replace the settings.
            If MessageBox.Show(owner,
                    "Restoring replaces all your current folders, items and settings with those in the backup. Continue?",
                    "Restore Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return False
            End If
            Try
                SettingsBackup.Import(dlg.FileName)
                Notifier.Post("Settings restored", IO.Path.GetFileName(dlg.FileName), True)
                ' Only a completed import returns True; a cancel at either prompt or a failure
                ' returns False, so callers reload only after a real change.
                Return True
            Catch ex As Exception
                AppLog.Caught(ex, "Restore")
                MessageBox.Show(owner,
                    "The backup wasn’t restored; your current settings are unchanged." & Environment.NewLine &
                    Environment.NewLine & ex.Message,
                    AppInfo.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Clear everything back to first-run defaults after confirming. Returns whether it was done.</summary>
    Public Shared Function ResetAll(owner As IWin32Window) As Boolean
        If MessageBox.Show(owner,
                "Remove all your folders, items and settings? Consider backing up first. This can’t be undone.",
                "Reset All Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return False
        End If
        ' Unlike in the other two actions, a failure here is not caught and reaches the caller.
        SettingsBackup.ResetAll()
        Return True
    End Function

End Class
