Namespace DataAccess
    ''' <summary>
    ''' These are placeholders for "no value", so a real -1 cannot be told apart from NullInt32.
    ''' </summary>
    Public Class NullValues
		Public Shared NullDateTime As DateTime = DateTime.MinValue
		Public Shared NullGuid As Guid = Guid.Empty
		Public Shared NullInt32 As Integer = -1
		Public Shared NullSingle As Single = -3.4028235E+38F 'Single.MinValue
		Public Shared NullDecimal As Decimal = -79228162514264337593543950335D 'Decimal.MinValue
		Public Shared NullString As String = Nothing
    End Class
End Namespace
