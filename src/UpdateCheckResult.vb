''' <summary>
''' What an update check produced. Either a newer version, a message for the
''' user (<see cref="[Error]"/>), or neither – meaning the installed version is
''' already the latest one.
''' </summary>
Public Class UpdateCheckResult

    Public Property Update As AvailableUpdate
    Public Property [Error] As String

    Public ReadOnly Property IsUpToDate As Boolean
        Get
            ' Also false when both Update and Error are set.
            Return Me.Update Is Nothing AndAlso Me.[Error] Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Update stays Nothing, so the result can't also offer an update.
    ''' </summary>
    Public Shared Function Failed(reason As String) As UpdateCheckResult
        Return New UpdateCheckResult With {.[Error] = reason}
    End Function

End Class
