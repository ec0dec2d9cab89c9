' Part of the SQL Server stand-in (see Program.vb): runs each statement batch on one in-memory SQLite
' database shared by all connections, and types the result columns as SQL Server would from their
' declared types (INT, BIGINT, NVARCHAR/VARCHAR, FLOAT, BIT, DECIMAL, DATETIME).

''' <summary>One result set: its columns and its rows, each value already of the column's CLR type.</summary>
Public Class ResultSet
    Public ReadOnly Names As New List(Of String)
    Public ReadOnly Types As New List(Of SqlDbType)
    Public ReadOnly Scales As New List(Of Byte)
    Public ReadOnly Rows As New List(Of Object())
End Class

''' <summary>What a batch gave: its result sets and the rows its INSERT, UPDATE and DELETE statements changed.</summary>
Public Class BatchResult
    Public ReadOnly ResultSets As New List(Of ResultSet)
    Public RecordsAffected As Integer
End Class

Public Class Database
    Private ReadOnly connection As New SqliteConnection("Data Source=:memory:")

    Public Sub New()
        connection.Open()
    End Sub

    ''' <summary>
    ''' Runs sql with the named parameters bound as SQLite parameters; one batch at a time.
    ''' </summary>
    Public Function Execute(sql As String, parameters As List(Of KeyValuePair(Of String, Object))) As BatchResult
        SyncLock connection
            Using command = connection.CreateCommand()
                command.CommandText = sql
                For Each p In parameters
                    command.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Dim result As New BatchResult
                Using reader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then result.ResultSets.Add(ReadResultSet(reader))
                    Loop While reader.NextResult()
                    result.RecordsAffected = reader.RecordsAffected
                End Using
                Return result
            End Using
        End SyncLock
    End Function

    Private Shared Function ReadResultSet(reader As SqliteDataReader) As ResultSet
        Dim result As New ResultSet
        Dim count = reader.FieldCount
        ' A column without a declared type is typed by its first value that is not NULL; past the last
        ' row a column gives its declared type, or BLOB.
        Dim typeNames(count - 1) As String
        While reader.Read()
            Dim row(count - 1) As Object
            reader.GetValues(row)
            result.Rows.Add(row)
            For i = 0 To count - 1
                If typeNames(i) Is Nothing AndAlso row(i) IsNot DBNull.Value Then typeNames(i) = reader.GetDataTypeName(i)
            Next
        End While
        For column = 0 To count - 1
            Dim i = column
            Dim values = result.Rows.Select(Function(r) r(i)).Where(Function(v) v IsNot DBNull.Value).ToList()
            Dim type = ColumnType(If(typeNames(i), reader.GetDataTypeName(i)), values)
            result.Names.Add(reader.GetName(i))
            result.Types.Add(type)
            For Each row In result.Rows
                If row(i) IsNot DBNull.Value Then row(i) = ToColumnType(row(i), type)
            Next
            result.Scales.Add(If(type = SqlDbType.Decimal, result.Rows.Select(Function(r) ScaleOf(r(i))).DefaultIfEmpty().Max(), CByte(0)))
        Next
        Return result
    End Function

    Private Shared Function ColumnType(typeName As String, values As List(Of Object)) As SqlDbType
        Dim name = typeName.ToUpperInvariant()
        If name.Contains("BIGINT") Then Return SqlDbType.BigInt
        If name.Contains("INT") Then
            Return If(values.All(Function(v) Convert.ToInt64(v) >= Integer.MinValue AndAlso Convert.ToInt64(v) <= Integer.MaxValue), SqlDbType.Int, SqlDbType.BigInt)
        End If
        If name.Contains("CHAR") OrElse name.Contains("TEXT") Then Return SqlDbType.NVarChar
        If name.Contains("FLOA") OrElse name.Contains("REAL") OrElse name.Contains("DOUB") Then Return SqlDbType.Float
        If name = "BIT" Then Return SqlDbType.Bit
        If name.Contains("DEC") OrElse name.Contains("NUMERIC") Then Return SqlDbType.Decimal
        If name.Contains("DATE") Then Return SqlDbType.DateTime
        ' BLOB: no declared type and only NULLs, as in SELECT NULL, which SQL Server types as int.
        Return SqlDbType.Int
    End Function

    Private Shared Function ToColumnType(value As Object, type As SqlDbType) As Object
        Dim invariant = CultureInfo.InvariantCulture
        Select Case type
            Case SqlDbType.Int : Return Convert.ToInt32(value, invariant)
            Case SqlDbType.BigInt : Return Convert.ToInt64(value, invariant)
            Case SqlDbType.Float : Return Convert.ToDouble(value, invariant)
            Case SqlDbType.Bit : Return Convert.ToBoolean(value, invariant)
            Case SqlDbType.Decimal : Return Convert.ToDecimal(value, invariant)
            Case SqlDbType.DateTime : Return Convert.ToDateTime(value, invariant)
            Case Else : Return Convert.ToString(value, invariant)
        End Select
    End Function

    Private Shared Function ScaleOf(value As Object) As Byte
        If value Is DBNull.Value Then Return 0
        Return CByte((Decimal.GetBits(CDec(value))(3) >> 16) And &HFF)
    End Function
End Class
