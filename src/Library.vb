''' <summary>
''' The in-memory model for the menu.
''' </summary>
Public Class Library
    ''' <summary>
    ''' A new library starts with an empty top folder named "Menu".
    ''' </summary>
    Public Property Root As LibraryFolder = New LibraryFolder() With {.Name = "Menu"}

    ''' <summary>
    ''' Names of installed apps (compared case-insensitively)
    ''' hidden by the user.
    ''' </summary>
    Public ReadOnly Property HiddenInstalledApps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)


    ''' <summary>
    ''' Kept in UTC and set when the library is created.
    ''' </summary>
    Public Property ModifiedAt As DateTime = DateTime.UtcNow

End Class
