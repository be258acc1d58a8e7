Imports Microsoft.Win32

''' <summary>
''' Starting with Windows: the app's value under the current user's Run key, which starts it
''' quietly (--startup) at sign-in. A failure is logged and never thrown.
''' </summary>
Public NotInheritable Class StartupRegistration

    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Private Sub New()
    End Sub

    ''' <summary>The Run value's data for this copy of the app.</summary>
    Private Shared ReadOnly Property Command As String
        Get
            Return $"""{AppInfo.ExecutablePath}"" --startup"
        End Get
    End Property

    ''' <summary>True when the Run key holds the app's value, wherever it points.</summary>
    Public Shared Function IsEnabled() As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RunKey)
                Return key?.GetValue(AppInfo.ProductName) IsNot Nothing
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

    ''' <summary>Writes the app's Run value, or deletes it.</summary>
    Public Shared Sub SetEnabled(enabled As Boolean)
        Try
            Using key = Registry.CurrentUser.CreateSubKey(RunKey, True)
                If enabled Then
                    key.SetValue(AppInfo.ProductName, Command, RegistryValueKind.String)
                Else
                    ' Passing False makes deleting an absent value a no-op.
                    key.DeleteValue(AppInfo.ProductName, False)
                End If
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Points an existing Run value at this copy when the app has moved; creates none, so a user
    ''' who turned starting with Windows off keeps it off.
    ''' </summary>
    Public Shared Sub RepairPath()
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RunKey, True)
                Dim current = key?.GetValue(AppInfo.ProductName)
                ' Windows paths ignore case, so a value differing only in case already points here.
                If current IsNot Nothing AndAlso Not String.Equals(current.ToString(), Command, StringComparison.OrdinalIgnoreCase) Then
                    key.SetValue(AppInfo.ProductName, Command, RegistryValueKind.String)
                End If
            End Using
        Catch ex As Exception
            AppLog.Caught(ex)
        End Try
    End Sub

End Class
