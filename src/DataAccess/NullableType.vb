' Converts values between nullable value types, display strings and database column values. There
' are three groups: formatting a nullable as text or a fallback string, and parsing text back into
' a nullable; turning a nullable into a boxed value or DBNull.Value for writing; and turning a
' DBNull or a boxed object into a nullable for reading. Every member is Shared and keeps no state,
' so calls need no order and the class is never instantiated. Parse failures in the
' string-to-nullable and DBNull-to-nullable methods give Nothing rather than an exception, so
' callers see a missing value and bad text the same way.
Namespace DataAccess
	Public MustInherit Class NullableType
#Region " original from: DataSet Wizard im March 10, 2008"

#Region " original: NullableType to String "
        ''' <summary>
        ''' With the default empty format the value prints in its type's general format, so
        ''' Empty(CShort(5)) gives "5" and Empty(Nothing, "", "-") gives "-".
        ''' </summary>
        Public Overloads Shared Function [Empty](ByVal inObj As Short?, Optional ByVal StringFormat As String = "", Optional ByVal EmptyChars As String = "") As String
            If inObj.HasValue Then
                ' 19.06.2015, StringFormat parameter with default value = "" is added and changes the "ToString()" into a "ToString(StringFormat)" call.
                Return inObj.Value.ToString(StringFormat)
            Else
                ' In VB, a Nothing EmptyChars also compares equal to "", so this test makes the
                ' result an empty string instead of Nothing when no placeholder is given.
                If EmptyChars <> String.Empty Then
                    Return EmptyChars
                Else
                    Return String.Empty
                End If
            End If
        End Function
        ''' <summary>
        ''' Works the same way as the Short overload. A format such as "N0" is passed straight to
        ''' Int32.ToString, so an invalid format string raises a FormatException rather than falling
        ''' back.
        ''' </summary>
        Public Overloads Shared Function [Empty](ByVal inObj As Integer?, Optional ByVal StringFormat As String = "", Optional ByVal EmptyChars As String = "") As String
            If inObj.HasValue Then
                ' 19.06.2015, StringFormat parameter with default value = "" is added and changes the "ToString()" into a "ToString(StringFormat)" call.
                Return inObj.Value.ToString(StringFormat)
            Else
                If EmptyChars <> String.Empty Then
                    Return EmptyChars
                Else
                    Return String.Empty
                End If
            End If
        End Function
        Public Overloads Shared Function [Empty](ByVal inObj As Long?, Optional ByVal StringFormat As String = "", Optional ByVal EmptyChars As String = "") As String
            If inObj.HasValue Then
                ' 19.06.2015, StringFormat parameter with default value = "" is added and changes the "ToString()" into a "ToString(StringFormat)" call.
                Return inObj.Value.ToString(StringFormat)
            Else
                If EmptyChars <> String.Empty Then
                    Return EmptyChars
                Else
                    Return String.Empty
                End If
            End If
        End Function
        ''' <summary>
        ''' For dates the format decides both the date and the time parts, and the result follows
        ''' the current culture; for example "dd.MM.yyyy" drops the time.
        ''' </summary>
        Public Overloads Shared Function [Empty](ByVal inObj As Date?, Optional ByVal StringFormat As String = "", Optional ByVal EmptyChars As String = "") As String
            If inObj.HasValue Then
                ' 19.06.2015, StringFormat parameter with default value = "" is added and changes the "ToString()" into a "ToString(StringFormat)" call.
                Return inObj.Value.ToString(StringFormat)
            Else
                If EmptyChars <> String.Empty Then
                    Return EmptyChars
                Else
                    Return String.Empty
                End If
            End If
        End Function
        Public Overloads Shared Function [Empty](ByVal inObj As Decimal?, Optional ByVal StringFormat As String = "", Optional ByVal EmptyChars As String = "") As String
            If inObj.HasValue Then
                ' 19.06.2015, StringFormat parameter with default value = "" is added and changes the "ToString()" into a "ToString(StringFormat)" call.
                Return inObj.Value.ToString(StringFormat)
            Else
                If EmptyChars <> String.Empty Then
                    Return EmptyChars
                Else
                    Return String.Empty
                End If
            End If
        End Function

        ' 25.04.2019, added TimeSpan? handling
        Public Overloads Shared Function [Empty](ByVal inObj As TimeSpan?, Optional ByVal StringFormat As String = "", Optional ByVal EmptyChars As String = "") As String
            ' A null TimeSpan? goes to the same fallback-text path as the numeric overloads.
            If inObj.HasValue Then
                ' 19.06.2015, StringFormat parameter with default value = "" is added and changes the "ToString()" into a "ToString(StringFormat)" call.
                Return inObj.Value.ToString(StringFormat)
            Else
                If EmptyChars <> String.Empty Then
                    Return EmptyChars
                Else
                    Return String.Empty
                End If
            End If
        End Function

        ''' <summary>
        ''' V.26.08.2014; In der Reihe ein Texterkennung und danach Datunsumwandlung eingefügt
        ''' </summary>
        Public Overloads Shared Function StringToDateTime(ByVal inStr As String) As Date?
            Dim d As Date
            ' VB's <> treats Nothing as "", so both a Nothing and an empty input skip parsing and
            ' return a null Date?. TryParse uses the current culture, so "03/04/2020" can give
            ' either March or April.
            If inStr <> "" AndAlso Date.TryParse(inStr, d) Then
                Return (d)
            Else
                ' In a function returning Date?, Nothing is a null nullable, not Date.MinValue.
                Return Nothing
            End If
        End Function

        Public Overloads Shared Function StringToDecimal(ByVal inStr As String) As Decimal?
            Dim d As Decimal
            ' Any text TryParse rejects, such as "12a", gives Nothing; the decimal separator
            ' depends on the current culture.
            If inStr <> "" AndAlso Decimal.TryParse(inStr, d) Then
                Return (d)
            Else
                Return Nothing
            End If
        End Function

        Public Overloads Shared Function StringToInt16(ByVal inStr As String) As Short?
            Dim i As Short
            ' Values outside the Short range fail TryParse and give Nothing, so "40000" gives
            ' Nothing, not a truncated number.
            If inStr <> "" AndAlso Short.TryParse(inStr, i) Then
                Return (i)
            Else
                Return Nothing
            End If
        End Function

        Public Overloads Shared Function StringToInt32(ByVal inStr As String) As Integer?
            Dim i As Integer
            If inStr <> "" AndAlso Integer.TryParse(inStr, i) Then
                Return (i)
            Else
                Return Nothing
            End If
        End Function

        Public Overloads Shared Function StringToInt64(ByVal inStr As String) As Long?
            Dim i As Long
            ' Leading and trailing white space is accepted by the default TryParse style, so " 42
            ' " gives 42.
            If inStr <> "" AndAlso Long.TryParse(inStr, i) Then
                Return (i)
            Else
                Return Nothing
            End If
        End Function

        Public Overloads Shared Function StringToTimeSpan(ByVal inStr As String) As TimeSpan?
            Dim t As TimeSpan
            ' TimeSpan.TryParse reads forms such as "1.02:03:04" (1 day, 2 h, 3 min, 4 s); a bare
            ' "5" is read as 5 days.
            If inStr <> "" AndAlso TimeSpan.TryParse(inStr, t) Then
                Return (t)
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region " original: NullableType to DBNull"
        ''' <summary>
        ''' The value is boxed into Object so it can be assigned directly to a data parameter or
        ''' column; a missing value becomes DBNull.Value, which a database accepts as NULL and a
        ''' null reference would not.
        ''' </summary>
        Public Overloads Shared Function DBNullOrValue(ByVal inObj As Date?) As Object
            If (inObj.HasValue) Then
                Return (inObj.Value)
            Else
                Return (DBNull.Value)
            End If
        End Function

        Public Overloads Shared Function DBNullOrValue(ByVal inObj As Decimal?) As Object
            If (inObj.HasValue) Then
                Return (inObj.Value)
            Else
                Return (DBNull.Value)
            End If
        End Function

        Public Overloads Shared Function DBNullOrValue(ByVal inObj As Long?) As Object
            If (inObj.HasValue) Then
                Return (inObj.Value)
            Else
                Return (DBNull.Value)
            End If
        End Function

        Public Overloads Shared Function DBNullOrValue(ByVal inObj As Integer?) As Object
            If (inObj.HasValue) Then
                Return (inObj.Value)
            Else
                Return (DBNull.Value)
            End If
        End Function

        Public Overloads Shared Function DBNullOrValue(ByVal inObj As Short?) As Object
            If (inObj.HasValue) Then
                ' A Short comes out boxed as Short, not widened, so the receiver sees the original
                ' type.
                Return (inObj.Value)
            Else
                Return (DBNull.Value)
            End If
        End Function

        ' 25.04.2019, added TimeSpan? handling
        Public Overloads Shared Function DBNullOrValue(ByVal inObj As TimeSpan?) As Object
            ' A TimeSpan is boxed as-is, keeping days and ticks for the column type to interpret.
            If (inObj.HasValue) Then
                Return (inObj.Value)
            Else
                Return (DBNull.Value)
            End If
        End Function

#End Region

#Region " original: DBNull to NullableType "
        Public Overloads Shared Function NothingOrDateTime(ByVal inObj As Object) As Date?
            Dim d As Date
            ' Only an actual DBNull.Value takes the else branch. A Nothing input passes this
            ' check, CStr turns it into Nothing, and TryParse then fails, so the result is also
            ' Nothing.
            If (Not DBNull.Value.Equals(inObj)) Then
                ' The object goes through its string form and is parsed again, so a boxed Date
                ' works only if its CStr text parses back under the current culture.
                If Date.TryParse(CStr(inObj), d) Then
                    Return (d)
                Else
                    Return (Nothing)
                End If
            Else
                Return (Nothing)
            End If
        End Function

        ''' <summary>
        ''' Unlike its siblings, this method has a single exit: both the DBNull case and a failed
        ''' parse fall through to the final Return Nothing.
        ''' </summary>
        Public Overloads Shared Function NothingOrDecimal(ByVal inObj As Object) As Decimal?
            Dim d As Decimal
            If (Not DBNull.Value.Equals(inObj)) Then
                Dim s As String
                ' CStr of a boxed Decimal or Double gives its text, which is then parsed again; a
                ' value CStr cannot convert raises an exception instead of yielding Nothing.
                s = CStr(inObj)

                If Decimal.TryParse(s, d) Then
                    Return (d)
                End If
            End If
            Return (Nothing)
        End Function

        Public Overloads Shared Function NothingOrInt32(ByVal inObj As Object) As Integer?
            Dim i As Integer
            If (Not DBNull.Value.Equals(inObj)) Then
                ' A boxed Long above the Int32 range, or a decimal string like "3.5", fails the
                ' parse and gives Nothing rather than being truncated.
                If Integer.TryParse(CStr(inObj), i) Then
                    Return (i)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Function

        Public Overloads Shared Function NothingOrInt16(ByVal inObj As Object) As Short?
            Dim i As Short
            If (Not DBNull.Value.Equals(inObj)) Then
                ' Same pattern at Short range, so a column value of 70000 gives Nothing.
                If Short.TryParse(CStr(inObj), i) Then
                    Return (i)
                Else
                    Return (Nothing)
                End If
            Else
                Return Nothing
            End If
        End Function

        ' 25.04.2019, added TimeSpan? handling
        Public Overloads Shared Function NothingOrTimeSpan(ByVal inObj As Object) As TimeSpan?
            Dim t As TimeSpan
            If (Not DBNull.Value.Equals(inObj)) Then
                ' Convert.ToString is used instead of CStr: it returns an empty string for Nothing
                ' and falls back to the object's own ToString, which turns a boxed TimeSpan into
                ' text that TryParse can read back.
                If TimeSpan.TryParse(Convert.ToString(inObj), t) Then
                    Return (t)
                Else
                    Return (Nothing)
                End If
            Else
                Return Nothing
            End If
        End Function

#End Region

#End Region

#Region " additional tool functions - space to specify "

#End Region

    End Class

End Namespace
