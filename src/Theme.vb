Imports System.Windows.Forms

''' <summary>
'''   Dark-mode re-skinning of a window's native controls. The application's
'''   dark mode does not reach combo boxes, tab pages and link labels by
'''   itself, so these are adjusted here; a light theme is left as is.
''' </summary>
Public NotInheritable Class Theme

    Private Sub New()
    End Sub

    ' The hyperlink colour used on dark backgrounds.

    Private Shared ReadOnly DarkLink As Color = Color.FromArgb(76, 194, 255)

    ''' <summary>Whether the application runs in dark mode.</summary>
    Public Shared ReadOnly Property IsDark As Boolean
        Get
            Try
                Return ColorMode.IsDarkModeEnabled
            Catch ex As Exception
                AppLog.Caught(ex, "IsDark")
                Return False
            End Try
        End Get
    End Property

    ''' <summary>Re-skins every control of <paramref name="root"/>'s tree into the dark theme; a light theme is left as is.</summary>
    Public Shared Sub Apply(root As Control)
        ' High-contrast mode is left alone, so the system's high-contrast colours win over the
        ' dark skin.
        If Not IsDark OrElse SystemInformation.HighContrast Then Return
        Try
            ApplyTree(root)
        Catch ex As Exception
            AppLog.Caught(ex, "Apply")
        End Try
    End Sub

    Private Shared Sub ApplyTree(c As Control)
        Select Case True
            Case TypeOf c Is ComboBox
                ' Reading Handle creates the native handle if it does not exist yet, so the theme
                ' applies even before the control is shown.
                NativeMethods.SetWindowTheme(c.Handle, "DarkMode_CFD", Nothing)
            Case TypeOf c Is TabPage
                ' While visual-style back colour is on, the page paints the light themed
                ' background whatever BackColor is.
                DirectCast(c, TabPage).UseVisualStyleBackColor = False
            Case TypeOf c Is LinkLabel
                Dim link = DirectCast(c, LinkLabel)
                ' All three states get the same colour, so visited and active links stay readable
                ' on dark backgrounds.
                link.LinkColor = DarkLink
                link.ActiveLinkColor = DarkLink
                link.VisitedLinkColor = DarkLink
        End Select
        ' Controls added after Apply are not re-skinned.
        For Each child As Control In c.Controls
            ApplyTree(child)
        Next
    End Sub

End Class
