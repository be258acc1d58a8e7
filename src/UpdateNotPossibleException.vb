''' <summary>An update can't be installed; the message says why.</summary>
Public Class UpdateNotPossibleException
    Inherits Exception

    ''' <summary>
    ''' Carries only a message; no inner exception is kept.
    ''' </summary>
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
