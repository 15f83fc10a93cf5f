' Static helpers that turn loosely typed values, such as boxed numbers, DBNull and strings, into
' strings, numbers, dates, booleans, Nothing or DBNull. Almost every conversion first asks IsNull
' and then IsNumeric or IsDate, and returns a fixed fallback instead of casting when either check
' fails. Time text goes through ToShortTimeString, which reads the user's short-time pattern from
' the registry. The dive helpers format surface intervals, convert time-zone offsets between
' "GMT+hh:mm" text, TimeSpan and seconds, and swap decimal separators. No state is shared between
' calls.
Imports Microsoft

Namespace Converter
Public Class Format

#Region "Methods: IsNull"

    ''' <summary>
    ''' Nothing, DBNull, a nullable numeric without a value, and any value whose ToString is empty
    ''' count as missing. Whitespace such as " " does not.
    ''' </summary>
    Public Shared Function IsNull(ByVal value As Object) As Boolean
        ' Purpose: check if value is null/empty, convert value to null when null/empty
        If value Is Nothing Then Return True
        If IsDBNull(value) Then Return True

        If TypeOf (value) Is Integer? Then
            Dim ix As Integer? = CType(value, Integer?)
            Return Not ix.HasValue
        End If

        If TypeOf (value) Is Long? Then
            Dim ix As Long? = CType(value, Long?)
            Return Not ix.HasValue
        End If

        If TypeOf (value) Is Double? Then
            Dim ix As Double? = CType(value, Double?)
            Return Not ix.HasValue
        End If

        If TypeOf (value) Is Single? Then
            Dim ix As Single? = CType(value, Single?)
            Return Not ix.HasValue
        End If

        ' When ToString is not empty, execution reaches End Function and returns the default
        ' False.
        If value.ToString = "" Then Return True
    End Function

#End Region
#Region "Methods: String"
    Public Shared Function ToNormalString(ByVal Value As Object) As String
        ' Purpose: converts value to specified string
        If IsNull(Value) Then Return ""
        Return Value.ToString
    End Function
#End Region
#Region "Methods: Integer"
    Public Shared Function ToListIndex(ByVal Value As Object) As Integer
        ' Or evaluates both sides. IsNumeric returns False for Nothing and DBNull, so the result
        ' is the same as a short-circuit test.
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0
        ' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. A numeric value outside
        ' the Integer range throws OverflowException.
        Return CInt(Value)
    End Function

    Public Shared Function ToNumericString(ByVal Value As Object) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return ""
        ' Math.Round also rounds halves to even, so 2.5 gives "2". The text uses the current
        ' culture's decimal separator.
        Return Math.Round(CDbl(Value), 0).ToString
    End Function

    Public Shared Function ToNumericString(ByVal Value As Object, ByVal Digits As Integer) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return ""
        Return Math.Round(CDbl(Value), Digits).ToString
    End Function

    Public Shared Function ToNumericString(ByVal Value As Object, ByVal NullString As String) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return NullString
        ' Unlike the other overloads, the value's own ToString is returned without rounding.
        Return Value.ToString
    End Function

    Public Shared Function ToNumericInt(ByVal Value As Object) As Integer
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0
        Return CInt(Value)
    End Function

    Public Shared Function ToNumericSng(ByVal Value As Object) As Single
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0.0
        Return CSng(Value)
    End Function

    Public Shared Function ToNumericDbl(ByVal Value As Object) As Double
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0.0
        Return CDbl(Value)
    End Function
#End Region
#Region "Methods: Date/Time"
    Public Shared Function ToDateString(ByVal Value As Object) As String
        If IsNull(Value) Or Not IsDate(Value) Then Return ""
        ' The short date pattern of the current culture decides the output.
        Return CDate(Value).ToShortDateString
    End Function
    Public Shared Function ToTimeString(ByVal Value As Object) As String
        If IsNull(Value) Or Not IsDate(Value) Then Return ""
        Return Format.ToShortTimeString(CDate(Value))
    End Function
    Public Shared Function ToShortTimeString(ByVal Value As DateTime) As String
        ' Purpose: date/timeString
        Dim strIntShortTimePattern As String = CStr(Win32.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\International", "sShortTime", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern))
        Return Value.ToString(strIntShortTimePattern)
    End Function
    Public Shared Function ToEntrytime(ByVal Value As Object) As DateTime?
        ' Purpose: converts the entrytime of the load value
        If IsNull(Value) Or Not IsDate(Value) Then Return Nothing
        ' The HH:mm text drops seconds and the date. CDate of a time-only string yields that time
        ' on the minimum date, so 14:37:52 becomes 14:37.
        Return CDate(CDate(Value).ToString("HH:mm"))
    End Function
    Public Shared Function ToDateTimeString(ByVal Value As Object) As String
        If IsNull(Value) Or Not IsDate(Value) Then Return ""
        Return CDate(Value).ToString
    End Function
#End Region
#Region "Methods: Boolean"
    Public Shared Function ToBoolean(ByVal Value As Object) As Boolean
        ' Purpose: true is only true when it has the value 1 or true
        If IsNull(Value) Then Return False
        If TypeOf (Value) Is Boolean Then Return CBool(Value)
        ' Only a real Boolean or a value whose text is exactly "1" gives True. The string "True"
        ' and the integer 2 give False.
        If Value.ToString = "1" Then Return True
        Return False
    End Function

    Public Shared Function ToBooleanString(ByVal Value As Object, ByVal TruePart As String) As String
        If IsNull(Value) Then Return ""
        If TypeOf (Value) Is Boolean Then
            ' Only a real Boolean True yields TruePart. The string "1" yields "", unlike
            ' ToBoolean.
            If CBool(Value) Then Return TruePart
        End If
        Return ""
    End Function

    Public Shared Function ToBooleanString(ByVal Value As Object, ByVal TruePart As String, ByVal FalsePart As String) As String
        If IsNull(Value) Then Return FalsePart
        If TypeOf (Value) Is Boolean Then
            If CBool(Value) Then Return TruePart
        End If
        Return FalsePart
    End Function

    Public Shared Function ToBooleanInt(ByVal Value As Object) As Integer
        If IsNull(Value) Then Return 0
        If TypeOf (Value) Is Boolean Then
            ' Convert.ToInt32 maps True to 1 and False to 0.
            Return Convert.ToInt32(CBool(Value))
        End If
        Return 0
    End Function
#End Region
#Region "Methods: To Nothing"
    Public Shared Function ToNothing(ByVal Value As Object) As Object
        ' Purpose: returns normal string data to nothing
        If IsNull(Value) Then Return Nothing
        Return Value
    End Function
    Public Shared Function ToNothingOrDate(ByVal Value As Object) As Object
        ' Purpose: converts value to specified object
        If IsNull(Value) Or Not IsDate(Value) Then Return Nothing
        ' The round trip through the short date string cuts the time back to midnight.
        Return CDate(CDate(Value).ToShortDateString)
    End Function

    Public Shared Function ToNothingOrTime(ByVal Value As Object) As Object
        ' Purpose: converts value to specified object
        If IsNull(Value) Or Not IsDate(Value) Then Return Nothing
        ' The time is rendered with the user's short-time pattern and then parsed back by CDate.
        ' Seconds are lost when the pattern lacks them.
        Return CDate(ToShortTimeString(CDate(Value)))
    End Function

    Public Shared Function ToNothingOrInteger(ByVal Value As Object) As Object
        ' Purpose: converts value to specified object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return Nothing
        Return CInt(Value)
    End Function

    Public Shared Function ToNothingOrSingle(ByVal Value As Object) As Object
        ' Purpose: converts value to specified object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return Nothing
        Return CSng(Value)
    End Function

    Public Shared Function ToNothingOrDouble(ByVal Value As Object) As Object
        ' Purpose: converts value to specified object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return Nothing
        Return CDbl(Value)
    End Function
#End Region
#Region "Methods: To DBNull"
    Public Shared Function ToDBNull(ByVal Value As Object) As Object
        ' Missing values become DBNull so they can be written to a database parameter. Other
        ' values pass through unchanged.
        If IsNull(Value) Then Return DBNull.Value
        Return Value
    End Function
    Public Shared Function ToDBNullOrDate(ByVal Value As Object) As Object
        ' Purpose: converts value to specified dbnull object
        If IsNull(Value) Or Not IsDate(Value) Then Return DBNull.Value
        ' As with ToNothingOrDate, the time part is dropped via the short date string.
        Return CDate(CDate(Value).ToShortDateString)
    End Function

    Public Shared Function ToDBNullOrTime(ByVal Value As Object) As Object
        ' Purpose: converts value to specified dbnull object
        If IsNull(Value) Or Not IsDate(Value) Then Return DBNull.Value
        Return CDate(ToShortTimeString(CDate(Value)))
    End Function

    Public Shared Function ToDBNullOrInteger(ByVal Value As Object) As Object
        ' Purpose: converts value to specified dbnull object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return DBNull.Value
        Return CInt(Value)
    End Function

    Public Shared Function ToDBNullOrSingle(ByVal Value As Object) As Object
        ' Purpose: converts value to specified dbnull object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return DBNull.Value
        Return CSng(Value)
    End Function

    Public Shared Function ToDBNullOrDouble(ByVal Value As Object) As Object
        ' Purpose: converts value to specified dbnull object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return DBNull.Value
        Return CDbl(Value)
    End Function
#End Region
#Region "Methods: Dive related"
    Public Shared Function ToSurfaceInterval(ByVal TimeSp As TimeSpan) As String
        If TimeSp.Ticks = 0 Then Return ""
        ' TotalHours is floored so whole days fold into the hours. For example, 1 day 2 h 5 min
        ' gives 26.08 hours, which shows as "26:05".
        Return Math.Floor(TimeSp.TotalHours).ToString("00") & ":" & TimeSp.Minutes.ToString("00")
    End Function
    Public Shared Function ToComma(ByVal Value As Object) As Double
        ' Missing or non-numeric input gives 0.0.
        Return ToComma(Value, 0.0)
    End Function
    Public Shared Function ToComma(ByVal Value As Object, ByVal ErrorValue As Double) As Double
        Dim nmfo As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
        ' Purpose: replace all different separators with the actuall numeric separator of the culture setting
        If IsNull(Value) Then Return ErrorValue
        ' Both comma and period become the culture's decimal separator, so "1,5" and "1.5" read
        ' the same. Text that holds both, such as "1,234.5", turns into "1.234.5", which is not
        ' numeric and gives ErrorValue.
        Dim NewValue As String = Value.ToString.Replace(",", nmfo.NumberDecimalSeparator)
        NewValue = NewValue.Replace(".", nmfo.NumberDecimalSeparator)
        If IsNumeric(NewValue) Then
            ' The string is converted to Double implicitly, using the current culture.
            Return NewValue
        Else
            Return ErrorValue
        End If
    End Function
    Public Shared Function CommaToPeriod(ByVal Value As Double) As String
        Dim nmfo As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
        ' Purpose: replace the numeric separator of the culture setting with a period
        Return Value.ToString.Replace(nmfo.NumberDecimalSeparator, ".")
    End Function
    Public Shared Function CommaToPeriod(ByVal Value As String) As String
        Dim nmfo As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
        ' Purpose: replace the numeric separator of the culture setting with a period
        Return Value.Replace(nmfo.NumberDecimalSeparator, ".")
    End Function

    ''' <summary>Sets the textstr to a clear Name representation</summary>
    Public Shared Function FormatText(ByVal TextStr As String) As String
        ' Purpose: sets the textstr in decent text (first letter capital rest small, after spaces for each word) and removes unwanted characters.
        Try
            TextStr = TextStr.ToLower
            ' An empty string makes Substring throw, and Nothing makes ToLower throw. Both cases
            ' end in the Catch and return "".
            TextStr = TextStr.Substring(0, 1).ToUpper & TextStr.Substring(1)
            For n As Integer = 1 To TextStr.Length - 1
                ' Each character that follows a space is uppercased. The length never changes, so
                ' the indexes stay valid: "JOHN o'brien" gives "John O'brien".
                If TextStr.Substring(n - 1, 1) = " " Then TextStr = TextStr.Substring(0, n) & TextStr.Substring(n, 1).ToUpper & TextStr.Substring(n + 1)
            Next
            Return TextStr
        Catch
            Return ""
        End Try
    End Function
    Public Shared Function CombineDateTime(ByVal Divedate As DateTime, ByVal Entrytime As Object) As DateTime
        ' Purpose: add a time to the divedate.
        If IsNull(Entrytime) Or Not IsDate(Entrytime) Then Return Divedate
        ' Only hour and minute of Entrytime are added. The time is added on top of any time
        ' already in Divedate, so midnight plus 09:15 gives 09:15.
        Return Divedate.Add(TimeSpan.Parse(CDate(Entrytime).ToString("HH:mm")))
    End Function
    Public Shared Function ToTimeZoneString(ByVal TimeSp As TimeSpan) As String
        If TimeSp.Ticks = 0 Then Return "GMT"
        Dim str As String = "GMT"
        ' The sign is inverted: a negative span prints "GMT+" and a positive one "GMT-". Only the
        ' Hours and Minutes components are used, so days are dropped. For example, -2 h gives
        ' "GMT+02:00".
        If TimeSp.Ticks < 0 Then
            TimeSp = TimeSp.Negate
            str = str & "+" & TimeSp.Hours.ToString("00") & ":" & TimeSp.Minutes.ToString("00")
        ElseIf TimeSp.Ticks > 0 Then
            str = str & "-" & TimeSp.Hours.ToString("00") & ":" & TimeSp.Minutes.ToString("00")
        End If
        Return str
    End Function
    Public Shared Function ToTimeZoneString(ByVal Value As Object) As String
        If IsNull(Value) Then Return ""
        If Value.ToString = "GMT" Then Return Value.ToString
        Dim TimeZonestr As String
        If Value.ToString.StartsWith("GMT") Then
            ' TrimStart removes any leading 'G', 'M', 'T' or '+' but keeps '-'. "GMT+02:00"
            ' becomes "02:00", which is parsed as 2 h, negated, and printed again as "GMT+02:00".
            TimeZonestr = Value.ToString.TrimStart("GMT+".ToCharArray)
            Try
                TimeZonestr = ToTimeZoneString(TimeSpan.Parse(TimeZonestr).Negate)
            Catch ex As Exception
                TimeZonestr = ""
            End Try
        ElseIf IsNumeric(Value) Then
            Dim sec As Double
            Try
                sec = CDbl(Value)
                ' Magnitudes above 15 are read as seconds and smaller ones as hours. Both 7200 and
                ' 2 give "GMT+02:00".
                If Math.Abs(sec) > 15 Then
                    TimeZonestr = ToTimeZoneString(TimeSpan.FromSeconds(sec).Negate)
                Else
                    TimeZonestr = ToTimeZoneString(TimeSpan.FromHours(sec).Negate)
                End If
            Catch ex As Exception
                TimeZonestr = ""
            End Try
        Else
            TimeZonestr = ""
        End If
        Return TimeZonestr
    End Function
    Public Shared Function ToDBNullOrTimeZone(ByVal Value As Object) As Object
        Dim o As String = ToNormalString(Value)
        Select Case o
            ' Plain "GMT" maps to zero seconds, returned as a boxed Integer rather than a Double.
            Case "GMT" : Return 0
            Case Else
                If o.StartsWith("GMT") Then
                    ' The same trim as in ToTimeZoneString applies: "GMT+02:00" gives 7200 and
                    ' "GMT-02:00" gives -7200, the inverse of the numeric branch there.
                    o = o.TrimStart("GMT+".ToCharArray)
                    Try
                        Dim secs As Double = TimeSpan.Parse(o).TotalSeconds
                        Return secs
                    Catch ex As Exception
                        Return DBNull.Value
                    End Try
                Else
                    ' Missing input becomes "" through ToNormalString and lands here as DBNull, as
                    ' does any text not starting with "GMT".
                    Return DBNull.Value
                End If
        End Select
    End Function

    Public Shared Function ToDateOrNow(ByVal Value As Object) As DateTime
        ' Purpose: converts value to specified DateTime object
        If IsNull(Value) Or Not IsDate(Value) Then Return Date.Now
        Return CDate(Value)
    End Function
    Public Shared Function ToDateOrUtcNow(ByVal Value As Object) As DateTime
        ' Purpose: converts value to specified DateTime object
        If IsNull(Value) Or Not IsDate(Value) Then Return Date.UtcNow
        Return CDate(Value)
    End Function
#End Region
End Class

End Namespace
