' Hands out a data mapper for a requested type; every type currently gets a new GenericMapper, so
' no mapper instance is shared between calls.
Namespace DataAccess.Mappers
    Public Class DataMapperFactoryBase
        Implements IDataMapperFactory

        Public Function GetMapper(ByVal objectType As System.Type) As IDataMapper Implements IDataMapperFactory.GetMapper
            Dim mapper As IDataMapper

            'Can add specific mappers for specific types here
            mapper = New GenericMapper(objectType)

            Return mapper
        End Function
    End Class
End Namespace
