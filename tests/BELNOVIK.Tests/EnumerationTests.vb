''' <summary>
''' Tests Enumeration through two subclasses, Colour and Size, whose public shared fields are the
''' members. The tests check that GetAll returns these fields in declaration order, through both its
''' generic and its Type form. They also check that FromValue and FromDisplayName throw
''' ApplicationException when nothing matches. Equality needs the same type and value, CompareTo
''' orders by numeric value, and AbsoluteDifference is symmetric.
''' </summary>
Public Class Colour
    Inherits Enumeration

    Public Shared Red As New Colour(1, "Red")
    Public Shared Green As New Colour(3, "Green")
    Public Shared Blue As New Colour(7, "Blue")

    Public Sub New()
    End Sub

    Public Sub New(value As Integer, displayName As String)
        MyBase.New(value, displayName)
    End Sub
End Class

Public Class Size
    Inherits Enumeration

    Public Shared Small As New Size(1, "Small")

    Public Sub New()
    End Sub

    Public Sub New(value As Integer, displayName As String)
        MyBase.New(value, displayName)
    End Sub
End Class

Public Class EnumerationTests

    <Fact>
    Public Sub GetAllFindsThePublicSharedMembers()
        ' The expected array lists the members in declaration order, so GetAll must keep that
        ' order.
        Assert.Equal({Colour.Red, Colour.Green, Colour.Blue}, Enumeration.GetAll(Of Colour)())
        Assert.Equal(New Object() {Colour.Red, Colour.Green, Colour.Blue}, Enumeration.GetAll(GetType(Colour)).Cast(Of Object)())
    End Sub

    <Fact>
    Public Sub LookupsFindAMemberOrThrow()
        Assert.Same(Colour.Green, Enumeration.FromValue(Of Colour)(3))
        Assert.Same(Colour.Blue, Enumeration.FromDisplayName(Of Colour)("Blue"))
        ' The values are 1, 3 and 7, so looking up 2 finds no member and throws.
        Assert.Throws(Of ApplicationException)(Function() Enumeration.FromValue(Of Colour)(2))
        Assert.Throws(Of ApplicationException)(Function() Enumeration.FromDisplayName(Of Colour)("Pink"))
    End Sub

    <Fact>
    Public Sub EqualityNeedsSameTypeAndValue()
        ' Only the value counts: a Colour with value 1 equals Red whatever its display name.
        Assert.True(Colour.Red = New Colour(1, "Other name"))
        Assert.True(Colour.Red <> Colour.Green)
        ' Size.Small also has value 1, but its type differs, so it does not equal Red.
        Assert.False(Colour.Red.Equals(Size.Small))
        Assert.False(Colour.Red.Equals("1"))
        Assert.Equal(0, Colour.Red.CompareTo(New Colour(1, "Red")))
        Assert.True(Colour.Red.CompareTo(Colour.Green) < 0)
        ' The order is numeric: 9 comes before 10, which a comparison of the text "9" and "10"
        ' would reverse.
        Assert.True(New Colour(9, "Nine").CompareTo(New Colour(10, "Ten")) < 0)
        ' Blue is 7 and Green is 3, so the difference is 4 in either argument order.
        Assert.Equal(4, Enumeration.AbsoluteDifference(Colour.Blue, Colour.Green))
        Assert.Equal(4, Enumeration.AbsoluteDifference(Colour.Green, Colour.Blue))
        Assert.Equal("Green", Colour.Green.ToString())
    End Sub

End Class
