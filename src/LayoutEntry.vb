''' <summary>
''' One position in the contents of a library folder: a subfolder, an item,
''' a separator or the installed apps, interleaved in a user-chosen order.
''' Order is the position in <see cref="LibraryFolder.Layout"/>; each entry
''' except the installed apps stores its GUID in the grammar
''' <c>[FIS]:{guid}</c>.
''' </summary>
''' <remarks>
''' F: folder
''' I: item
''' S: separator
''' A: installed apps
''' </remarks>
Public Structure LayoutEntry
    Implements IEquatable(Of LayoutEntry)

    Public ReadOnly Kind As LayoutKind
    Public ReadOnly Id As Guid

    Public Sub New(kind As LayoutKind, id As Guid)
        Me.Kind = kind
        ' Installed apps always carry Guid.Empty whatever id is passed, so every installed-apps
        ' entry compares equal and there is only ever one kind of it.
        Me.Id = If(kind = LayoutKind.InstalledApps, Guid.Empty, id)
    End Sub

    Public Shared Function ForFolder(id As Guid) As LayoutEntry
        Return New LayoutEntry(LayoutKind.Folder, id)
    End Function

    Public Shared Function ForItem(id As Guid) As LayoutEntry
        Return New LayoutEntry(LayoutKind.Item, id)
    End Function

    ' Each separator is distinguished by its GUID but has no other entity.
    Public Shared Function NewSeparator() As LayoutEntry
        Return New LayoutEntry(LayoutKind.Separator, Guid.NewGuid())
    End Function

    Public Shared ReadOnly Property InstalledApps As LayoutEntry
        Get
            Return New LayoutEntry(LayoutKind.InstalledApps, Guid.Empty)
        End Get
    End Property

    Public ReadOnly Property IsSeparator As Boolean
        Get
            Return Kind = LayoutKind.Separator
        End Get
    End Property

    Public Overrides Function ToString() As String

        Select Case Kind
            Case LayoutKind.Folder
                ' The "B" format wraps the GUID in braces, e.g.
                ' "F:{xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}", which TryParse reads back.
                Return $"F:{Id:B}"
            Case LayoutKind.Item
                Return $"I:{Id:B}"
            Case LayoutKind.Separator
                Return $"S:{Id:B}"
            ' Any kind other than folder, item or separator is written as "A".
            Case Else
                Return "A"
        End Select
    End Function

    Public Shared Function TryParse(text As String, ByRef result As LayoutEntry) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        ' Surrounding whitespace is ignored, but "A" and the kind letters are matched
        ' case-sensitively, so "a" or "f:{...}" fail.
        text = text.Trim()
        If text = "A" Then
            result = InstalledApps
            Return True
        End If
        ' A kind letter, a colon and at least one more character are required before the GUID is
        ' tried.
        If text.Length < 3 OrElse text(1) <> ":"c Then Return False
        Dim id As Guid
        ' Guid.TryParse also accepts GUIDs without braces, so "I:" followed by a bare GUID parses
        ' as well.
        If Not Guid.TryParse(text.Substring(2), id) Then Return False
        Select Case text(0)
            Case "F"c
                result = ForFolder(id)
                Return True
            Case "I"c
                result = ForItem(id)
                Return True
            Case "S"c
                ' The parsed id is kept rather than making a new one, so a separator keeps its
                ' identity across a save and reload.
                result = New LayoutEntry(LayoutKind.Separator, id)
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overloads Function Equals(other As LayoutEntry) As Boolean Implements IEquatable(Of LayoutEntry).Equals
        ' Equality is by kind and id only.
        Return Kind = other.Kind AndAlso Id = other.Id
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is LayoutEntry AndAlso Equals(DirectCast(obj, LayoutEntry))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCode.Combine(Kind, Id)
    End Function

    Public Shared Operator =(a As LayoutEntry, b As LayoutEntry) As Boolean
        Return a.Equals(b)
    End Operator
    Public Shared Operator <>(a As LayoutEntry, b As LayoutEntry) As Boolean
        Return Not a.Equals(b)
    End Operator
End Structure
