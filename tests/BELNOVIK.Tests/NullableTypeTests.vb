Imports System.Globalization

Public Class NullableTypeTests

    Public Sub New()
        ' Setting the invariant culture makes "12.5" parse with a dot as the decimal separator and
        ' keeps date and time text the same whatever culture the machine uses, since the
        ' constructor runs before each test.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub EmptyFormatsAValueAndFallsBackWithoutOne()
        ' When a value is present, Empty applies the format string: 42 with "0000" is padded to
        ' "0042", and without a format a Long 1234 gives its plain text "1234".
        Assert.Equal("0042", NullableType.Empty(CType(42, Integer?), "0000"))
        Assert.Equal("1234", NullableType.Empty(CType(1234L, Long?)))
        Assert.Equal("2020-01-02", NullableType.Empty(CType(New Date(2020, 1, 2), Date?), "yyyy-MM-dd"))
        ' With no format given, 1.5 hours comes out in TimeSpan's default form "01:30:00".
        Assert.Equal("01:30:00", NullableType.Empty(CType(TimeSpan.FromHours(1.5), TimeSpan?)))
        ' Without a value, the third argument is returned instead of formatted text, and a Nothing
        ' fallback comes back as String.Empty rather than Nothing.
        Assert.Equal("-", NullableType.Empty(CType(Nothing, Decimal?), "0.00", "-"))
        Assert.Equal(String.Empty, NullableType.Empty(CType(Nothing, Short?), "", Nothing))
    End Sub

    <Fact>
    Public Sub StringToParsesTextAndGivesNoValueOtherwise()
        Assert.Equal(New Date(2020, 1, 2), NullableType.StringToDateTime("2020-01-02").Value)
        Assert.Equal(12.5D, NullableType.StringToDecimal("12.5").Value)
        ' CShort makes the expected value a Short so that it is compared with the Short? result on
        ' equal terms.
        Assert.Equal(CShort(-7), NullableType.StringToInt16("-7"))
        Assert.Equal(1000, NullableType.StringToInt32("1000"))
        Assert.Equal(5000000000L, NullableType.StringToInt64("5000000000"))
        Assert.Equal(New TimeSpan(1, 30, 0), NullableType.StringToTimeSpan("01:30"))

        ' Empty text, Nothing, 40000 (above Short.MaxValue 32767), a fraction for an integer type
        ' and non-numeric text each give a result with no value rather than an exception.
        Assert.False(NullableType.StringToDateTime("").HasValue)
        Assert.False(NullableType.StringToDecimal(Nothing).HasValue)
        Assert.False(NullableType.StringToInt16("40000").HasValue)
        Assert.False(NullableType.StringToInt32("1.5").HasValue)
        Assert.False(NullableType.StringToInt64("abc").HasValue)
        Assert.False(NullableType.StringToTimeSpan("not a time").HasValue)
    End Sub

    <Fact>
    Public Sub DBNullOrValueAndBack()
        ' A Nullable with no value becomes the shared DBNull.Value instance, checked by reference
        ' with Assert.Same.
        Assert.Same(DBNull.Value, NullableType.DBNullOrValue(CType(Nothing, Integer?)))
        Assert.Same(DBNull.Value, NullableType.DBNullOrValue(CType(Nothing, Date?)))
        ' A present value is returned as its underlying value, so 5L comes back as a Long.
        Assert.Equal(5L, NullableType.DBNullOrValue(CType(5L, Long?)))
        Assert.Equal(2.5D, NullableType.DBNullOrValue(CType(2.5D, Decimal?)))

        ' In the reverse direction, DBNull becomes a Nullable without a value for each type.
        Assert.False(NullableType.NothingOrDateTime(DBNull.Value).HasValue)
        Assert.False(NullableType.NothingOrDecimal(DBNull.Value).HasValue)
        Assert.False(NullableType.NothingOrInt32(DBNull.Value).HasValue)
        Assert.False(NullableType.NothingOrInt16(DBNull.Value).HasValue)
        Assert.False(NullableType.NothingOrTimeSpan(DBNull.Value).HasValue)

        Assert.Equal(New Date(2020, 1, 2), NullableType.NothingOrDateTime(New Date(2020, 1, 2)).Value)
        ' NothingOrDecimal converts the Double 12.5 to a Decimal, while NothingOrInt32 gives no
        ' value for 12.5 instead of rounding, and NothingOrInt16 gives none for 70000 instead of
        ' overflowing.
        Assert.Equal(12.5D, NullableType.NothingOrDecimal(12.5).Value)
        Assert.Equal(12, NullableType.NothingOrInt32(12))
        Assert.False(NullableType.NothingOrInt32(12.5).HasValue)
        Assert.False(NullableType.NothingOrInt16(70000).HasValue)
        Assert.Equal(TimeSpan.FromMinutes(90), NullableType.NothingOrTimeSpan(TimeSpan.FromMinutes(90)))
    End Sub

End Class
