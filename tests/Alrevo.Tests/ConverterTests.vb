Imports System.Globalization
Imports System.Threading
Imports Alrevo.Converter

''' <summary>Coordinates (Converter.Geo) and value conversions (Converter.Format).</summary>
Public Class ConverterTests

    ''' <summary>
    ''' xUnit builds a fresh instance for every test, so each test starts under the invariant
    ''' culture even though several tests switch the thread to de-DE or fr-FR partway through.
    ''' </summary>
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub CoordinatesConvertBothWaysForEachHemisphere()
        ' Degrees, minutes and seconds add as 12 + 30/60 + 36/3600 = 12.51, and the S suffix makes
        ' the result negative; the third argument compares to nine decimal places.
        Assert.Equal(-12.51, Geo.WG84ToDouble("12°30'36""S"), 9)
        Assert.Equal(12.51, Geo.WG84ToDouble("12°30'36""N"), 9)
        Assert.Equal(-70.5, Geo.WG84ToDouble("70°30'0""W"), 9)
        Assert.Equal(34.25, Geo.WG84ToDouble("34°15'0""E"), 9)
        Assert.Equal(12.51, Geo.WG84ToDouble("12°30'36,0""N"), 9)
        ' Without the degree, minute and second marks the text is not recognised, and the result
        ' is 0 rather than an exception.
        Assert.Equal(0, Geo.WG84ToDouble("12 30 36 N"))
        ' The reverse direction picks the letter from the sign and the coordinate type, N or S for
        ' latitude and E or W for longitude, and writes whole seconds without a fraction.
        Assert.Equal("12°30'36""S", Geo.DoubleToWG84(-12.51, Geo.eCoordinateType.Latitude))
        Assert.Equal("12°30'36""N", Geo.DoubleToWG84(12.51, Geo.eCoordinateType.Latitude))
        Assert.Equal("70°30'0""W", Geo.DoubleToWG84(-70.5, Geo.eCoordinateType.Longitude))
        ' Half a second added to 34.25 degrees comes back as 0.5 seconds, so fractional seconds
        ' survive with a period as separator.
        Assert.Equal("34°15'0.5""E", Geo.DoubleToWG84(34.25 + 0.5 / 3600, Geo.eCoordinateType.Longitude))
    End Sub

    <Fact>
    Public Sub TypedCoordinatesAreTidied()
        Assert.Equal("12°30'36.5""S", Geo.FormatWG84("12°30'36,5""s", Geo.eCoordinateType.Latitude))
        ' A bare decimal stays in the degree field instead of being split into minutes, and a
        ' missing hemisphere becomes N for a positive latitude.
        Assert.Equal("12.5°0'0""N", Geo.FormatWG84("12.5", Geo.eCoordinateType.Latitude))
        ' Unreadable text after the degree mark becomes zero minutes and seconds.
        Assert.Equal("8°0'0""E", Geo.FormatWG84("8°x", Geo.eCoordinateType.Longitude))
        Assert.Equal("", Geo.FormatWG84("north", Geo.eCoordinateType.Longitude))
        Assert.Equal("", Geo.FormatWG84(Nothing, Geo.eCoordinateType.Latitude))
        ' Under de-DE and fr-FR the comma in "12,5" is read as the decimal mark, while the output
        ' still uses a period.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Assert.Equal("12.5°0'0""N", Geo.FormatWG84("12,5", Geo.eCoordinateType.Latitude))
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
        Assert.Equal("12.5°0'0""N", Geo.FormatWG84("12,5", Geo.eCoordinateType.Latitude))
    End Sub

    <Fact>
    Public Sub GetDMSSplitsACoordinate()
        Dim c As Geo.Coordinate = Geo.GetDMS("12°30'36.5""S")
        Assert.Equal({12.0, 30.0, 36.5}, {c.Deg, c.Min, c.Sec})
        Assert.Equal(Geo.Direction.S, c.Dir)
        Assert.Equal(Geo.Direction.W, Geo.GetDMS("70°30'0,25""W").Dir)
        ' An unreadable seconds field or an unknown hemisphere letter gives a value equal to a
        ' newly constructed Coordinate instead of throwing.
        Assert.Equal(New Geo.Coordinate, Geo.GetDMS("70°30'x""W"))
        Assert.Equal(New Geo.Coordinate, Geo.GetDMS("70°30'0""Q"))
    End Sub

    <Fact>
    Public Sub TruncateCutsTowardZeroAndMapLinksTakeTheirDefaults()
        ' Truncate drops the fraction toward zero, so -12.7 becomes -12 where Math.Floor would
        ' give -13.
        Assert.Equal(12, Geo.Truncate(12.7))
        Assert.Equal(-12, Geo.Truncate(-12.7))
        Assert.Equal("http://maps.google.com/maps?f=q&hl=en&q=1.5,-2.25&ie=UTF8&t=k&om=1&z=15", Geo.GetGoogleMapsURL(1.5, -2.25))
        Assert.Equal("http://maps.google.com/maps?f=q&hl=en&q=1.5,-2.25&ie=UTF8&t=k&om=1&z=9", Geo.GetGoogleMapsURL(1.5, -2.25, 9))
        ' The name argument never appears in the link, and the language code is lower-cased into
        ' hl.
        Assert.Equal("http://maps.google.com/maps?f=q&hl=en&q=1.5,-2.25&ie=UTF8&t=k&om=1&z=9", Geo.GetGoogleMapsURL(1.5, -2.25, 9, "Reef"))
        Assert.Equal("http://maps.google.com/maps?f=q&hl=de&q=1.5,-2.25&ie=UTF8&t=k&om=1&z=9", Geo.GetGoogleMapsURL(1.5, -2.25, 9, "Reef", "DE"))
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Assert.Equal("http://maps.google.com/maps?f=q&hl=en&q=1.5,-2.25&ie=UTF8&t=k&om=1&z=15", Geo.GetGoogleMapsURL(1.5, -2.25))
    End Sub

    <Fact>
    Public Sub NullsAndTheToFamilies()
        Dim noInt As Integer? = Nothing
        ' A Nullable Integer with no value boxes to Nothing, so CObj(noInt) counts as null like
        ' DBNull and the empty string.
        Assert.All({Nothing, DBNull.Value, "", CObj(noInt)}, Sub(v) Assert.True(Format.IsNull(v)))
        Assert.All({0, " ", False}, Sub(v) Assert.False(Format.IsNull(v)))
        Assert.Equal({"", "5"}, {Format.ToNormalString(DBNull.Value), Format.ToNormalString(5)})
        Assert.Equal({0, 2, 3}, {Format.ToListIndex("abc"), Format.ToListIndex(2.5), Format.ToListIndex("3")})
        ' With no second argument 2.5 prints as "2", but with fallback text 7.5 prints in full;
        ' the fallback is returned only for null input.
        Assert.Equal({"", "2", "3.14", "n/a", "7.5"}, {Format.ToNumericString("x"), Format.ToNumericString(2.5), Format.ToNumericString(3.14159, 2), Format.ToNumericString(Nothing, "n/a"), Format.ToNumericString(7.5, "n/a")})
        Assert.Equal({0, 4}, {Format.ToNumericInt("x"), Format.ToNumericInt("4")})
        Assert.Equal({0.0F, 1.5F}, {Format.ToNumericSng(Nothing), Format.ToNumericSng("1.5")})
        Assert.Equal({0.0, 1.25}, {Format.ToNumericDbl(DBNull.Value), Format.ToNumericDbl("1.25")})

        Dim dive As New DateTime(2026, 12, 16, 14, 30, 45)
        Assert.Equal({"", dive.ToShortDateString, dive.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern), dive.ToString}, {Format.ToDateString("x"), Format.ToDateString(dive), Format.ToTimeString(dive), Format.ToDateTimeString(dive)})
        ' ToEntrytime keeps hours and minutes and drops the seconds, so 14:30:45 becomes 14:30;
        ' empty input gives Nothing.
        Assert.Equal(New TimeSpan(14, 30, 0), Format.ToEntrytime(dive).Value.TimeOfDay)
        Assert.Null(Format.ToEntrytime(""))

        ' Only "1", 1 and True count as true; the text "True" does not.
        Assert.Equal({True, True, False, True, False}, {Format.ToBoolean("1"), Format.ToBoolean(1), Format.ToBoolean("True"), Format.ToBoolean(True), Format.ToBoolean(Nothing)})
        ' ToBooleanString writes the true text for a Boolean True but not for the text "1", and
        ' otherwise the false text, or an empty string when none is given.
        Assert.Equal({"yes", "", "", "0", "1"}, {Format.ToBooleanString(True, "yes"), Format.ToBooleanString("1", "yes"), Format.ToBooleanString(Nothing, "yes"), Format.ToBooleanString(Nothing, "1", "0"), Format.ToBooleanString(True, "1", "0")})
        Assert.Equal({1, 0, 0}, {Format.ToBooleanInt(True), Format.ToBooleanInt("1"), Format.ToBooleanInt(Nothing)})

        ' Each ToNothingOr variant returns Nothing for empty or unparsable input and otherwise the
        ' converted value; the date variant keeps only the date part.
        Assert.Equal({Nothing, "a", Nothing, dive.Date, Nothing, 5, Nothing, 1.5F, Nothing, 2.5},
                     {Format.ToNothing(""), Format.ToNothing("a"), Format.ToNothingOrDate("x"), Format.ToNothingOrDate(dive), Format.ToNothingOrInteger("x"), Format.ToNothingOrInteger("5"), Format.ToNothingOrSingle(""), Format.ToNothingOrSingle("1.5"), Format.ToNothingOrDouble("x"), Format.ToNothingOrDouble("2.5")})
        Assert.Equal(New TimeSpan(14, 30, 0), CDate(Format.ToNothingOrTime(dive)).TimeOfDay)
        Assert.Equal({DBNull.Value, "a", DBNull.Value, dive.Date, DBNull.Value, 5, DBNull.Value, 1.5F, DBNull.Value, 2.5},
                     {Format.ToDBNull(""), Format.ToDBNull("a"), Format.ToDBNullOrDate("x"), Format.ToDBNullOrDate(dive), Format.ToDBNullOrInteger("x"), Format.ToDBNullOrInteger("5"), Format.ToDBNullOrSingle(""), Format.ToDBNullOrSingle("1.5"), Format.ToDBNullOrDouble("x"), Format.ToDBNullOrDouble("2.5")})
        Assert.Equal(DBNull.Value, Format.ToDBNullOrTime(Nothing))
        Assert.Equal(New TimeSpan(14, 30, 0), CDate(Format.ToDBNullOrTime(dive)).TimeOfDay)
    End Sub

    <Fact>
    Public Sub DiveHelpers()
        ' An interval prints as total hours and minutes without wrapping at a day, so one day, one
        ' hour and five minutes gives "25:05"; zero gives an empty string.
        Assert.Equal({"", "25:05"}, {Format.ToSurfaceInterval(TimeSpan.Zero), Format.ToSurfaceInterval(New TimeSpan(1, 1, 5, 0))})
        Assert.Equal({"", "John Smith"}, {Format.FormatText(""), Format.FormatText("jOHN smith")})
        Dim day As New DateTime(2026, 12, 16)
        Assert.Equal({day.AddMinutes(14 * 60 + 30), day}, {Format.CombineDateTime(day, "14:30:45"), Format.CombineDateTime(day, Nothing)})

        ' The TimeSpan overload reverses the sign, so an offset of minus five and a half hours
        ' prints as GMT+05:30.
        Assert.Equal({"GMT", "GMT+05:30", "GMT-05:30"}, {Format.ToTimeZoneString(TimeSpan.Zero), Format.ToTimeZoneString(New TimeSpan(-5, -30, 0)), Format.ToTimeZoneString(New TimeSpan(5, 30, 0))})
        ' The object overload passes valid GMT text through, reads 19800 as seconds (5.5 hours)
        ' and 2 as hours without reversing the sign, and gives an empty string for Nothing or
        ' unreadable text.
        Assert.Equal({"", "GMT", "GMT-05:00", "GMT+05:30", "GMT+05:30", "GMT+02:00", "", ""},
                     {Format.ToTimeZoneString(CObj(Nothing)), Format.ToTimeZoneString("GMT"), Format.ToTimeZoneString("GMT-05:00"), Format.ToTimeZoneString("GMT+05:30"), Format.ToTimeZoneString(19800), Format.ToTimeZoneString(2), Format.ToTimeZoneString("GMTx"), Format.ToTimeZoneString("x")})
        ' Parsing goes back to seconds: +05:30 is 5.5 × 3600 = 19800 and -05:00 is -18000, while
        ' unreadable or empty text gives DBNull.
        Assert.Equal({0, 19800.0, -18000.0, DBNull.Value, DBNull.Value}, {Format.ToDBNullOrTimeZone("GMT"), Format.ToDBNullOrTimeZone("GMT+05:30"), Format.ToDBNullOrTimeZone("GMT-05:00"), Format.ToDBNullOrTimeZone("GMTx"), Format.ToDBNullOrTimeZone("")})
        Assert.Equal(day, Format.ToDateOrNow("2026-12-16"))
        Assert.InRange(Format.ToDateOrNow(Nothing), Now.AddMinutes(-1), Now)

        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        ' Under de-DE both "3,5" and "3.5" read as 3.5; "1,234.5", with mixed separators, is not
        ' read, so the second argument 9 is returned; Nothing gives 0.
        Assert.Equal({3.5, 3.5, 9.0, 0.0}, {Format.ToComma("3,5"), Format.ToComma("3.5"), Format.ToComma("1,234.5", 9), Format.ToComma(Nothing)})
        Assert.Equal({"2.5", "2.5"}, {Format.CommaToPeriod(2.5), Format.CommaToPeriod("2,5")})
    End Sub

End Class
