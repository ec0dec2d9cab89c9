Namespace DomainModel
    ''' <summary>
    ''' Marks a data-access class storing entity type T.
    ''' </summary>
    Public Interface IDALBase(Of T)
    End Interface
End Namespace
