''' <summary>A newer version, as known to the app, and the package to download.</summary>
Public Class AvailableUpdate

    ''' <summary>
    ''' Parsed version, unlike the manifest's plain string.
    ''' </summary>
    Public Property Version As Version
    Public Property Notes As String = ""
    Public Property ReleaseNotesUrl As String
    Public Property Package As UpdatePackage
    Public Property Source As String = ""

End Class
