' Base for class-based enumerations, where a subclass declares its members as public shared fields
' holding instances, each with an integer value and a display name. Members are found by
' reflection over those fields. FromValue and FromDisplayName return the first member that matches
' and throw when none does. Equality and hashing use the string form of the value plus the exact
' runtime type, while ordering uses the raw integer.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection

Namespace DomainModel
    Public Class Enumeration
        Implements IComparable

        Private ReadOnly m_value As Integer

        Public ReadOnly Property DisplayName As String
            Get
                Return m_displayName
            End Get
        End Property
        Private ReadOnly m_displayName As String

        ''' <summary>
        ''' Value returns the Integer as a String, so Equals compares the string forms.
        ''' </summary>
        Public ReadOnly Property Value() As String
            Get
                Return m_value
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(value As Integer, displayName As String)
            Me.m_value = value
            Me.m_displayName = displayName
        End Sub

        Public Overrides Function ToString() As String
            Return Me.DisplayName
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim otherValue As Enumeration = TryCast(obj, Enumeration)

            If otherValue IsNot Nothing Then
                ' Requires the exact same runtime type, so members of two different subclasses
                ' that both have value 1 are never equal.
                Dim typeMatches As Boolean = Me.[GetType]().Equals(obj.[GetType]())
                Dim valueMatches As Boolean = Me.Value.Equals(otherValue.Value)

                Return typeMatches And valueMatches
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.Value.GetHashCode()
        End Function

        ''' <summary>
        ''' Parses both string values back into numbers; for example, values 3 and 7 give 3 - 7 =
        ''' -4, and Abs turns that into 4.
        ''' </summary>
        Public Shared Function AbsoluteDifference(firstValue As Enumeration, secondValue As Enumeration) As Integer
            Return CInt(Math.Abs(CDbl(firstValue.Value) - CDbl(secondValue.Value)))
        End Function
        Public Shared Function FromValue(Of T As {Enumeration, New})(value As Integer) As T
            ' Compares through CDbl of the string value, so value 5 matches the member whose Value
            ' is "5"; the first match that GetAll yields wins.
            Return parse(Of T, Integer)(value, "value", Function(item) CDbl(item.Value) = value)
        End Function

        Public Shared Function FromDisplayName(Of T As {Enumeration, New})(displayName As String) As T
            Return parse(Of T, String)(displayName, "display name", Function(item) item.DisplayName = displayName)
        End Function

        Private Shared Function parse(Of T As {Enumeration, New}, K)(value As K, description As String, predicate As Func(Of T, Boolean)) As T
            Dim matchingItem = GetAll(Of T).FirstOrDefault(predicate)

            If matchingItem Is Nothing Then
                ' Reached when no member matches, for example FromValue(99) on a type that has no
                ' member with value 99; the message names the value, what was searched and the
                ' type.
                Throw New ApplicationException(String.Format("'{0} is not a valid {1} in {2}", value, description, GetType(T)))
            End If

            Return matchingItem
        End Function


        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            ' Orders by the underlying integer, not by the string Value, so 10 sorts after 9.
            Return Me.m_value.CompareTo(TryCast(obj, Enumeration).m_value)
        End Function

        Overloads Shared Operator =(obj As Enumeration, obj2 As Enumeration) As Boolean
            Return obj.Equals(obj2)
        End Operator

        Overloads Shared Operator <>(obj As Enumeration, obj2 As Enumeration) As Boolean
            Return Not obj.Equals(obj2)
        End Operator

        Public Shared Iterator Function GetAll(Of T As {Enumeration, New})() As IEnumerable(Of T)
            ' DeclaredOnly limits the search to shared fields written on T itself, so members
            ' declared on a base enumeration class are not returned; fields whose value is not a T
            ' are skipped.
            For Each Item In GetType(T).GetFields(BindingFlags.Public Or BindingFlags.[Static] Or BindingFlags.DeclaredOnly)
                Dim localObject As New T()
                Dim locatedValue As T = TryCast(Item.GetValue(localObject), T)

                If locatedValue IsNot Nothing Then
                    Yield locatedValue
                End If
            Next
        End Function

        Public Shared Iterator Function GetAll(type As Type) As IEnumerable
            For Each Item In type.GetFields(BindingFlags.Public Or BindingFlags.[Static] Or BindingFlags.DeclaredOnly)
                Dim localObject As Object = Activator.CreateInstance(type)
                Dim locatedValue As Object = Item.GetValue(localObject)

                Yield locatedValue
            Next
        End Function
    End Class
End Namespace
