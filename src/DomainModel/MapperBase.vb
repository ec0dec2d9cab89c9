' Base for mappers that turn each row of a data reader into a T through a subclass's Map, reading
' the reader to its end. One overload returns a new collection, and the other appends to a
' collection the caller supplies.
Imports System.Collections.ObjectModel

Namespace DomainModel
    Public MustInherit Class MapperBase(Of T)

        Public MustOverride Function Map(ByVal record As IDataRecord) As T

        Public Function MapAll(ByVal reader As IDataReader) As ICollection(Of T)
            Dim resultCollection As ICollection(Of T)

            resultCollection = New Collection(Of T)
            While reader.Read()
                Try
                    resultCollection.Add(Map(reader))
                Catch
                    Throw
                End Try
            End While
            Return resultCollection
        End Function

        ''' <summary>
        ''' Items already in the collection are kept, and new rows are added after them.
        ''' </summary>
        Public Sub MapAll(ByVal reader As IDataReader, ByRef collection As ICollection(Of T))
            While reader.Read()
                Try
                    collection.Add(Map(reader))
                Catch
                    Throw
                End Try
            End While
        End Sub

    End Class
End Namespace
