Imports System.Text.Json.Serialization

''' <summary>
''' A description of the latest available version of the program.
''' </summary>
Public Class UpdateManifest

    ''' <summary>The version of this file format.</summary>
    <JsonPropertyName("format")> Public Property Format As String = ""
    ''' <summary>
    ''' An absent property leaves "" here, but leaves Nothing in Notes, ReleaseNotesUrl, Packages
    ''' and Signature.
    ''' </summary>
    <JsonPropertyName("app")> Public Property App As String = ""
    <JsonPropertyName("version")> Public Property Version As String = ""
    ''' <summary>The lowest Windows build this version runs on.</summary>
    <JsonPropertyName("minimumOsBuild")> Public Property MinimumOsBuild As Integer
    <JsonPropertyName("notes")> Public Property Notes As String
    <JsonPropertyName("releaseNotesUrl")> Public Property ReleaseNotesUrl As String
    ''' <summary>
    ''' One package per platform, keyed by name.
    ''' </summary>
    <JsonPropertyName("packages")> Public Property Packages As Dictionary(Of String, UpdatePackage)
    ''' <summary>The signature of the manifest.</summary>
    <JsonPropertyName("signature")> Public Property Signature As String

End Class

''' <summary>The download for one platform.</summary>
Public Class UpdatePackage

    <JsonPropertyName("file")> Public Property File As String = ""
    <JsonPropertyName("sha256")> Public Property Sha256 As String = ""
    <JsonPropertyName("size")> Public Property Size As Long

End Class
