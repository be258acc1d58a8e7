' Stand-in for the colour modes of .NET's Windows Forms (Application.SetColorMode, IsDarkModeEnabled,
' SystemColorMode), which Mono lacks: it keeps the mode the app chooses and answers whether it is dark.
Imports Microsoft.Win32

Namespace Global.System.Windows.Forms

    Public Enum SystemColorMode
        Classic
        System
        Dark
    End Enum

    Public NotInheritable Class ColorMode

        Private Shared _mode As SystemColorMode = SystemColorMode.Classic

        Private Sub New()
        End Sub

        Public Shared Sub SetColorMode(mode As SystemColorMode)
            _mode = mode
        End Sub

        ''' <summary>Dark when chosen, or when following a system whose apps use the dark mode (as Windows
        ''' records it under Themes\Personalize).</summary>
        Public Shared ReadOnly Property IsDarkModeEnabled As Boolean
            Get
                If _mode = SystemColorMode.System Then
                    Dim light = Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Themes\Personalize",
                                                  "AppsUseLightTheme", 1)
                    Return light IsNot Nothing AndAlso CInt(light) = 0
                End If
                Return _mode = SystemColorMode.Dark
            End Get
        End Property

    End Class

End Namespace
