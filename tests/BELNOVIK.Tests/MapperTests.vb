''' <summary>
''' Maps the two rows of the fixture's People table, Anna (Id 1, Age 30) and Ben (Id 2), in Id
''' order. PersonRow goes through the generic mapper from DataMapperFactoryBase, which fills
''' properties by column name. WrongPersonRow checks the error raised when a column cannot be
''' assigned to its property. PersonRowMapper is a hand-written MapperBase subclass that tests both
''' MapAll overloads. Each test opens its own reader through SqlHelper on the connection string
''' taken from StandInFixture.
''' </summary>
Public Class PersonRow
    Public Property Id As Integer
    Public Property Name As String
    ''' <summary>
    ''' This default is what the test expects to remain for Ben's row.
    ''' </summary>
    Public Property Age As Integer = NullValues.NullInt32
    ''' <summary>
    ''' People has no Nickname column, so the mapper leaves this initial value unchanged.
    ''' </summary>
    Public Property Nickname As String = "none"
End Class

Public Class WrongPersonRow
    ''' <summary>
    ''' Name is declared Integer while the Name column holds text, so mapping it fails at ordinal 1.
    ''' The ordinal is 1 because Name is the second selected column, counted from 0.
    ''' </summary>
    Public Property Name As Integer
End Class

Public Class PersonRowMapper
    Inherits MapperBase(Of PersonRow)

    Public Overrides Function Map(record As IDataRecord) As PersonRow
        ' Reads only ordinals 0 and 1 and leaves Age at its default.
        Return New PersonRow With {.Id = record.GetInt32(0), .Name = record.GetString(1)}
    End Function
End Class

''' <summary>
''' Every class in the StandIn collection shares one StandInFixture, which provides the connection
''' string.
''' </summary>
<Collection("StandIn")>
Public Class MapperTests
    Private ReadOnly connectionString As String
    Private Const SelectPeople As String = "SELECT Id, Name, Age FROM People ORDER BY Id"

    Public Sub New(fixture As StandInFixture)
        connectionString = fixture.ConnectionString
    End Sub

    <Fact>
    Public Sub GenericMapperFillsPropertiesByColumnName()
        Dim mapper = New DataMapperFactoryBase().GetMapper(GetType(PersonRow))
        Dim people As New List(Of PersonRow)
        Using reader = SqlHelper.GetReader(connectionString, SelectPeople, New SqlParameter() {})
            While reader.Read()
                people.Add(CType(mapper.Map(reader), PersonRow))
            End While
        End Using
        Assert.Equal({1, 2}, people.Select(Function(p) p.Id))
        Assert.Equal("Anna", people(0).Name)
        Assert.Equal(30, people(0).Age)
        Assert.Equal(NullValues.NullInt32, people(1).Age)
        Assert.Equal("none", people(0).Nickname)
    End Sub

    <Fact>
    Public Sub GenericMapperNamesTheOrdinalThatDoesNotFit()
        Dim mapper = New DataMapperFactoryBase().GetMapper(GetType(WrongPersonRow))
        Using reader = SqlHelper.GetReader(connectionString, SelectPeople, New SqlParameter() {})
            reader.Read()
            ' Assert.Throws requires exactly Exception, not a subclass of it.
            Dim ex = Assert.Throws(Of Exception)(Function() mapper.Map(reader))
            Assert.StartsWith("Error mapping ordinal 1 to property Name", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub MapAllMapsEveryRowAndTheByRefOverloadAppends()
        Dim mapper As New PersonRowMapper
        Using reader = SqlHelper.GetReader(connectionString, SelectPeople, New SqlParameter() {})
            Assert.Equal({"Anna", "Ben"}, mapper.MapAll(reader).Select(Function(p) p.Name))
        End Using

        ' The list already holds one row, and the ByRef overload adds Anna and Ben after it rather
        ' than replacing it.
        Dim people As ICollection(Of PersonRow) = New List(Of PersonRow) From {New PersonRow With {.Name = "Earlier"}}
        Using reader = SqlHelper.GetReader(connectionString, SelectPeople, New SqlParameter() {})
            mapper.MapAll(reader, people)
        End Using
        Assert.Equal({"Earlier", "Anna", "Ben"}, people.Select(Function(p) p.Name))
    End Sub
End Class
