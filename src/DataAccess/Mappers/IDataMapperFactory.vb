Namespace DataAccess.Mappers
    ''' <summary>
    ''' Gives the mapper for objects of objectType.
    ''' </summary>
    Public Interface IDataMapperFactory
        Function GetMapper(ByVal objectType As System.Type) As IDataMapper
    End Interface
End Namespace
