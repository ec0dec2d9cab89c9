Imports System.ComponentModel

Public Class Person
    Inherits DomainEntity(Of Person)

    ''' <summary>
    ''' A key of -1 is what makes a new Person transient, as the first test asserts.
    ''' </summary>
    Public Property Id As Integer = -1

    <Description("Family name")>
    Public Property Name As String

    ''' <summary>
    ''' Age has no setter; nothing in these tests reads it.
    ''' </summary>
    Public ReadOnly Property Age As Integer

    Public Overrides ReadOnly Property UniqueID As Object
        Get
            Return Id
        End Get
    End Property
End Class

''' <summary>
''' Invoice has a Long key, so the transient check is also tested with -1 as a Long and not just as
''' an Integer.
''' </summary>
Public Class Invoice
    Inherits DomainEntity(Of Invoice)

    Public Property Number As Long = -1

    Public Overrides ReadOnly Property UniqueID As Object
        Get
            Return Number
        End Get
    End Property
End Class

Public Class DomainEntityTests

    <Fact>
    Public Sub MinusOneIntegerOrLongKeyIsTransient()
        Assert.True(New Person().IsTransient())
        Assert.True(New Invoice().IsTransient())
        ' A key of 0 is not transient: only -1 is.
        Assert.False(New Person With {.Id = 0}.IsTransient())
        Assert.False(New Invoice With {.Number = 0}.IsTransient())
    End Sub

    <Fact>
    Public Sub TransientEntitiesEqualOnlyThemselves()
        Dim a As New Person, b As New Person
        Assert.True(a = a)
        ' Two new Persons both have key -1, yet they differ, so a transient entity equals only
        ' itself.
        Assert.False(a = b)
        Assert.True(a <> b)
        Assert.False(a.Equals(New Person With {.Id = 1}))
        Assert.Equal(a.GetHashCode(), a.GetHashCode())
    End Sub

    <Fact>
    Public Sub SavedEntitiesEqualByKey()
        Dim a As New Person With {.Id = 5}, b As New Person With {.Id = 5}
        Assert.True(a = b)
        Assert.True(a.Equals(b))
        Assert.Equal(a.GetHashCode(), b.GetHashCode())
        Assert.True(a <> New Person With {.Id = 6})
        ' Both keys are 5, but Person and Invoice are different types, so they are not equal.
        Assert.False(a.Equals(New Invoice With {.Number = 5}))
    End Sub

    <Fact>
    Public Sub NothingOperands()
        Dim nobody As Person = Nothing
        Assert.True(nobody = Nothing)
        Assert.False(nobody = New Person With {.Id = 1})
        Assert.False(New Person With {.Id = 1} = nobody)
        Assert.False(New Person With {.Id = 1}.Equals(Nothing))
    End Sub

    <Fact>
    Public Sub GetAttributeFromGivesThePropertysAttributeOrNothing()
        Dim p As New Person
        Assert.Equal("Family name", Attributes.GetAttributeFrom(Of DescriptionAttribute)(p, "Name").Description)
        ' Id has no DescriptionAttribute, so the lookup gives Nothing instead of throwing.
        Assert.Null(Attributes.GetAttributeFrom(Of DescriptionAttribute)(p, "Id"))
    End Sub

End Class
