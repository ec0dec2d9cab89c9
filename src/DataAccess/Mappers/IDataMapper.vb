Namespace DataAccess.Mappers
    ''' <summary>
    ''' Turns the reader's current row into one object.
    ''' </summary>
    Public Interface IDataMapper
        Function Map(ByVal reader As IDataReader) As Object
    End Interface
End Namespace
