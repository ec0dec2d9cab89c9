' BELNOVIK's example: what a caller of the library writes. It takes the connection string as its one
' argument: dotnet run --project example -- "<connection string>"

Public Class Customer
    Inherits DomainEntity(Of Customer)

    ''' <summary>
    ''' Starting Id at NullValues.NullInt32 marks a Customer built in code and not yet given a key;
    ''' Main always sets Id before inserting.
    ''' </summary>
    Public Property Id As Integer = NullValues.NullInt32
    Public Property Name As String
    Public Property Discount As Decimal?

    ''' <summary>
    ''' The key that DomainEntity compares entities by; the tests show this for Person, whose
    ''' Integer key is returned boxed the same way.
    ''' </summary>
    Public Overrides ReadOnly Property UniqueID As Object
        Get
            Return Id
        End Get
    End Property
End Class

Public Class CustomerDAL
    Inherits SQLDALBase(Of Customer)

    Private ReadOnly connectionString As String

    Public Sub New(connectionString As String)
        Me.connectionString = connectionString
    End Sub

    Public Sub CreateTable()
        ' Dropping the table first lets each run start empty, so after Main's three inserts Count
        ' gives 3 and not a running total.
        SqlHelper.ExecuteNonQuery(connectionString, "DROP TABLE IF EXISTS Customers; CREATE TABLE Customers (Id INT, Name NVARCHAR(50), Discount DECIMAL(5,2))", New SqlParameter() {})
    End Sub

    Public Sub Insert(customer As Customer)
        ' Discount is Decimal? and is Nothing for Ben in Main, so it goes through
        ' NullableType.DBNullOrValue; Id and Name are passed as they are.
        SqlHelper.ExecuteNonQuery(connectionString, "INSERT INTO Customers (Id, Name, Discount) VALUES (@id, @name, @discount)",
            {New SqlParameter("@id", customer.Id), New SqlParameter("@name", customer.Name), New SqlParameter("@discount", NullableType.DBNullOrValue(customer.Discount))})
    End Sub

    Public Function GetAll() As List(Of Customer)
        ' This is the generic mapper, which fills properties by column name, as MapperTests show.
        ' The three selected columns match Customer's three properties.
        Dim mapper = New DataMapperFactoryBase().GetMapper(GetType(Customer))
        Dim customers As New List(Of Customer)
        ' ORDER BY Id prints the rows in insert order (Anna, Ben, Cleo); without it the order is
        ' not fixed.
        Using reader = SqlHelper.GetReader(connectionString, "SELECT Id, Name, Discount FROM Customers ORDER BY Id", New SqlParameter() {})
            While reader.Read()
                customers.Add(CType(mapper.Map(reader), Customer))
            End While
        End Using
        Return customers
    End Function

    Public Function Count() As Integer
        Return CInt(SqlHelper.ExecuteScalar(connectionString, "SELECT COUNT(*) FROM Customers", New SqlParameter() {}))
    End Function
End Class

Module Program
    Sub Main(args As String())
        ' The only argument is the connection string. With none given, args(0) throws before any
        ' table is touched.
        Dim customers As New CustomerDAL(args(0))
        customers.CreateTable()
        customers.Insert(New Customer With {.Id = 1, .Name = "Anna", .Discount = 5D})
        customers.Insert(New Customer With {.Id = 2, .Name = "Ben"})
        customers.Insert(New Customer With {.Id = 3, .Name = "Cleo", .Discount = 12.5D})
        For Each customer In customers.GetAll()
            Console.WriteLine("{0} {1}, discount {2}, transient: {3}", customer.Id, customer.Name, NullableType.Empty(customer.Discount, "0.00", "none"), customer.IsTransient())
        Next
        Console.WriteLine("{0} customers", customers.Count())
    End Sub
End Module
