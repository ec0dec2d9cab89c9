Imports System.Runtime.Serialization

Namespace DomainModel
    Public Module Attributes
        ''' <summary>
        ''' Returns the first T attribute on the named public property, or Nothing if it has none.
        ''' propertyName must name a public property of the instance's runtime type.
        ''' </summary>
        Public Function GetAttributeFrom(Of T As Attribute)(ByVal instance As Object, ByVal propertyName As String) As T
            Dim attrType As Type = GetType(T)
            Dim prop As System.Reflection.PropertyInfo = instance.[GetType]().GetProperty(propertyName)
            If prop.GetCustomAttributes(attrType, False).Count > 0 Then
                Return CType(prop.GetCustomAttributes(attrType, False).First(), T)
            Else
                Return Nothing
            End If
        End Function
    End Module

    <DataContract()>
    Partial Public MustInherit Class DomainEntity(Of T)
        Implements IPersistent(Of T), IEquatable(Of T)

        Protected Sub New()
        End Sub

        Public MustOverride ReadOnly Property UniqueID As Object Implements IPersistent(Of T).UniqueID


        Public Function IsTransient() As Boolean
            Dim typ As Type = UniqueID.GetType
            ' Integer-type IDs mark an unsaved entity with -1; 0 counts as saved. -1 is converted
            ' to the ID's type because a boxed Long never equals a boxed Integer: -1L.Equals(-1)
            ' is False.
            If (typ Is GetType(Integer) Or typ Is GetType(Short) Or typ Is GetType(Long)) Then
                Return UniqueID.Equals(Convert.ChangeType(-1, typ))
            Else
                Return UniqueID.Equals(Nothing)
            End If
        End Function


        '-------------------------------------------------------------------------------------------------------------
        ' this is the ddd pattern for comparing if
        ' two entities are equal. 
        ' 		1. Check if both entities have the same type
        ' 		2. check if the Ids match
        ' 		3. if both entities are transient, compare the identities
        '-------------------------------------------------------------------------------------------------------------
        Public Overrides Function Equals(obj As Object) As Boolean
            ' Only the generic argument is checked, so two different subclasses of DomainEntity(Of
            ' T) with equal IDs compare equal.
            If obj Is Nothing OrElse Not TypeOf obj Is DomainEntity(Of T) Then
                Return False
            End If
            If ReferenceEquals(Me, obj) Then
                Return True
            End If
            Dim otherEntity As DomainEntity(Of T) = TryCast(obj, DomainEntity(Of T))
            '//
            '// transient objects are only equal if
            '// they are the same. so, if either of the
            '// objects are transient, we've already
            '// established they wern't identical, so
            '// return false
            '// 
            If otherEntity.IsTransient OrElse Me.IsTransient Then Return False

            Return otherEntity.UniqueID.Equals(Me.UniqueID)
        End Function

        '-------------------------------------------------------------------------------------------------------------
        ' returns a hash value identifying objects by
        ' ID and if it's transient, identity of object
        '-------------------------------------------------------------------------------------------------------------
        Public Overrides Function GetHashCode() As Integer
            ' Transient entities hash by reference and saved ones by ID, so the hash changes once
            ' an ID is assigned; don't keep such an entity in a hash-based collection across that
            ' change.
            If IsTransient() Then
                Return MyBase.GetHashCode()
            Else
                Return Me.UniqueID.GetHashCode() Xor 31
            End If
        End Function

        '-------------------------------------------------------------------------------------------------------------
        ' operator overloads to check for equality
        '-------------------------------------------------------------------------------------------------------------
        Public Shared Operator =(left As DomainEntity(Of T), right As DomainEntity(Of T)) As Boolean
            ' Object.Equals avoids re-entering this operator; two Nothing operands are equal.
            If Object.Equals(left, Nothing) Then
                Return Object.Equals(right, Nothing)
            Else
                Return left.Equals(right)
            End If
        End Operator

        Public Shared Operator <>(left As DomainEntity(Of T), right As DomainEntity(Of T)) As Boolean
            Return Not (left = right)
        End Operator
        Public Overloads Function Equals(other As T) As Boolean Implements System.IEquatable(Of T).Equals
            Return Equals(CObj(other))
        End Function


    End Class
End Namespace
