Namespace DomainModel
    ''' <summary>
    ''' An entity stored under a key of its own.
    ''' </summary>
    Public Interface IPersistent(Of T)
        ReadOnly Property UniqueID As Object
    End Interface
End Namespace
