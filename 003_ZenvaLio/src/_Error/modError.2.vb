Namespace _Error
Public Module modError
    ''' <summary>
    ''' A single process-wide slot; each assignment replaces the previously stored exception.
    ''' </summary>
    Private pException As Exception = Nothing
    Public Property _Exception As Exception
        Get
            Return pException
        End Get
        Set(ByVal value As Exception)
            pException = value
        End Set
    End Property
End Module
End Namespace
