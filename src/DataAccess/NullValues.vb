' Holds one sentinel per type to mark a missing value where a non-nullable field cannot hold
' Nothing; these Shared fields are assignable, not constants.
Namespace DataAccess
    Public Class NullValues
		Public Shared NullDateTime As DateTime = DateTime.MinValue
		Public Shared NullGuid As Guid = Guid.Empty
		Public Shared NullInt32 As Integer = -1
		Public Shared NullSingle As Single = Single.MinValue
		Public Shared NullDecimal As Decimal = Decimal.MinValue
		Public Shared NullString As String = Nothing
    End Class
End Namespace
