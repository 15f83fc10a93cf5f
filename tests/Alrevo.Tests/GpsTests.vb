Imports System.Collections.Concurrent
Imports System.Reflection

''' <summary>GPS tracking and navigation, read from recorded NMEA files through the main window.</summary>
Public Class GpsTests

    ''' <summary>
    ''' NMEA writes latitude as ddmm.mmm and longitude as dddmm.mmm, so these are exactly 27°0'N and
    ''' 34°0'E.
    ''' </summary>
    Private Const North27 As String = "2700.000,N"
    Private Const East34 As String = "03400.000,E"

    ''' <summary>The statuses that the window's GPS reports, in order.</summary>
    Private Shared Function Statuses(ByVal Form As frmMain) As ConcurrentQueue(Of String)
        ' The GPS object sits in a private field of the window, so reflection reads it; the
        ' handler is attached before Start so the earliest statuses are caught, and the concurrent
        ' queue lets whichever thread raises the event enqueue.
        Dim gps As Tools.GPS = GetType(frmMain).GetField("_clsGPS", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
        Dim seen As New ConcurrentQueue(Of String)
        AddHandler gps.StatusChanged, Sub(Message) seen.Enqueue(Message)
        Return seen
    End Function

    <Fact>
    Public Sub StartShowsTheFixInTheChosenUnitsAndEnablesSaving()
        ' No fix at first, then a fix a second later.
        Dim device As String = WriteFile("start.nmea", Nmea("GPGGA,120000,,,,,0,00,,,M,,M,,") & Fix(1, "2730.500,N", "03415.250,E"))
        Using form As frmMain = OpenMainForm(NewLogbook(), device)
            Dim seen As ConcurrentQueue(Of String) = Statuses(form)
            Click(form, "Start")
            Assert.True(Button(form, "Stop").Enabled)
            ' The course comes from the RMC sentence, the last of a fix, so once it shows, the
            ' position, altitude and speed of that fix are in place.
            Pump(Function() Nav(form).Direction = "45.0°")
            ' The no-fix GGA and the fix raise only these two statuses; "Position received"
            ' reaches the panel without a StatusChanged event.
            Assert.Equal({"Searching GPS...", "Get Position..."}, seen.ToArray())
            Assert.Equal("Position received", Nav(form).Status)
            ' 2730.500 is 27 degrees and 30.5 minutes, shown as 27°30'30"; 03415.250 likewise
            ' gives 34°15'15".
            Assert.Equal("27°30'30""N", Nav(form).Latitude)
            Assert.Equal("34°15'15""E", Nav(form).Longitude)
            Assert.Equal("12.50 m", Nav(form).Altitude)
            Assert.Equal("10.00 kn", Nav(form).Speed)
            ' While reading runs, the Start button reads Pause, which Button finds by the start of
            ' its text.
            Assert.NotNull(Button(form, "Pause"))
            Assert.True(Button(form, "Add new site").Enabled)
            Assert.True(Button(form, "Update site").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub PauseHoldsTheUpdatesUntilResume()
        ' Each fix lies a minute of latitude further north and a second later, so any update
        ' during the pause would change the latitude.
        Dim device As String = WriteFile("pause.nmea", Fix(0, "2700.000,N", East34) & Fix(1, "2701.000,N", East34) & Fix(2, "2702.000,N", East34) & Fix(3, "2703.000,N", East34))
        Using form As frmMain = OpenMainForm(GpsDevice:=device)
            Click(form, "Start")
            Pump(Function() Nav(form).Direction IsNot Nothing)
            Click(form, "Pause")
            ' The short wait lets an update already queued before Pause land before the held value
            ' is taken.
            Idle(0.2)
            Dim held As String = Nav(form).Latitude
            ' A second and a half covers at least one fix that would otherwise have arrived.
            Idle(1.5)
            Assert.Equal("Paused...", Nav(form).Status)
            Assert.Equal(held, Nav(form).Latitude)
            Click(form, "Resume")
            Pump(Function() Nav(form).Latitude <> held)
            Assert.Equal("Position received", Nav(form).Status)
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsTheReadingAndResetsTheButtons()
        Dim device As String = WriteFile("stop.nmea", Fix(0, "2700.000,N", East34) & Fix(1, "2701.000,N", East34) & Fix(2, "2702.000,N", East34))
        Using form As frmMain = OpenMainForm(GpsDevice:=device)
            Click(form, "Start")
            ' The first fix ends with its course; the next comes a second later.
            Pump(Function() Nav(form).Direction IsNot Nothing)
            Click(form, "Stop")
            Dim last As String = Nav(form).Latitude
            Assert.False(Button(form, "Stop").Enabled)
            Assert.True(Button(form, "Start").Enabled)
            Assert.Equal("Click on Start to get the position", Nav(form).Status)
            Idle(1.5)
            Assert.Equal(last, Nav(form).Latitude)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutADeviceStartEndsInAMessageAndResets()
        Using form As frmMain = OpenMainForm()
            Assert.Equal("No GPS device found.", MessageOf(Sub() Click(form, "Start")))
            ' Stop is disabled again only after the message is answered, so the test pumps until
            ' it is.
            Pump(Function() Not Button(form, "Stop").Enabled)
            Assert.NotNull(Button(form, "Start"))
            Assert.Equal("Click on Start to get the position", Nav(form).Status)
        End Using
    End Sub

    <Fact>
    Public Sub EachUnitShowsTheValuesConverted()
        Dim logbook As String = NewLogbook({"North", "28°0'0""N", "34°0'0""E"})
        Using form As frmMain = OpenMainForm(logbook, WriteFile("units.nmea", Fix(0, North27, East34)))
            ' North, the only destination with coordinates, lies one degree of latitude north of
            ' the fix.
            Combo(form, "cmbPlaceDest").SelectedIndex = 0
            ' Each text is 10 knots converted: ×1.852 gives 18.52 km/h, and 18.52 / 3.6 gives 5.14
            ' m/s.
            Dim speeds As New Dictionary(Of MenuItem, String) From {
                {form.mnuKn, "10.00 kn"}, {form.mnuKmh, "18.52 km/h"}, {form.mnuMs, "5.14 m/s"}, {form.mnuMph, "11.51 mph"}, {form.mnuFts, "16.88 ft/s"}}
            For Each unit As KeyValuePair(Of MenuItem, String) In speeds
                unit.Key.PerformClick()
                ' Reading restarts for each unit, and the wait ends only when the speed shows in
                ' that unit.
                Click(form, "Start")
                Pump(Function() Nav(form).Speed = unit.Value)
                Click(form, "Stop")
            Next
            ' One degree of latitude apart.
            Assert.Equal("12.50 m", Nav(form).Altitude)
            Assert.Equal("111.20 km", Nav(form).Distance)
            form.mnuDistImperial.PerformClick()
            Click(form, "Start")
            ' Imperial converts both the altitude, 12.5 m / 0.3048 = 41.01 ft, and the distance,
            ' to miles.
            Pump(Function() Nav(form).Altitude = "41.01 ft")
            Assert.Equal("69.09 mi", Nav(form).Distance)
        End Using
    End Sub

    <Fact>
    Public Sub NavigationShowsTheTimeAndArrivalWithinADayAndBeyond()
        Dim logbook As String = NewLogbook({"North", "28°0'0""N", "34°0'0""E"})
        ' The two fixes share a position and differ only in speed, so the time to go jumps from
        ' hours to days.
        Dim device As String = WriteFile("nav.nmea", Fix(0, North27, East34, Knots:="10") & Fix(1, North27, East34, Knots:="1"))
        Using form As frmMain = OpenMainForm(logbook, device)
            Combo(form, "cmbPlaceDest").SelectedIndex = 0
            Click(form, "Start")
            ' 111.2 km at 10 kn take 6 h 0 min 14 s, at 1 kn 2 days 12 h 2 min.
            Pump(Function() Nav(form).TimeTo = "06:00")
            ' 6 h 0 min 14 s is 21614 s; the window computed its ETA before this line, so a time
            ' up to two seconds earlier also passes, and within a day only the short time shows.
            Dim arrival As DateTime = Now.AddSeconds(21614)
            Assert.Contains(Nav(form).ETA, {arrival.ToShortTimeString, arrival.AddSeconds(-2).ToShortTimeString})
            Pump(Function() Nav(form).TimeTo = "2:12:02")
            ' 216146 s is 2 days, 12 h, 2 min and 26 s; beyond a day the time to go reads
            ' days:hours:minutes and the ETA includes the date.
            arrival = Now.AddSeconds(216146)
            Assert.Contains(Nav(form).ETA, {arrival.ToString, arrival.AddSeconds(-1).ToString, arrival.AddSeconds(-2).ToString})
        End Using
    End Sub

    <Fact>
    Public Sub BadUnknownVoidAndEmptySentencesAreSkippedAndHemispheresSigned()
        ' Each skipped sentence would set the speed to 99 kn; the last GGA sets only position and altitude.
        Dim device As String = WriteFile("rules.nmea",
            Fix(0, "3330.000,S", "07030.000,W", Alt:="20.0", Course:="200") &
            Nmea("GPRMC,120000,A,1000.000,N,01000.000,E,99,99,161226,,").Replace(",N,", ",S,") &
            Nmea("GPGGA,120000,,,,,0,00,,,M,,M,,") &
            "$GPRMC,120000,A,1000.000,N,01000.000,E,99,99,161226,," & vbCrLf &
            Nmea("GPXYZ,120000,A,1000.000,N,01000.000,E,99,99,161226,,") &
            Nmea("GPRMC,120000,V,1000.000,N,01000.000,E,99,99,161226,,") &
            Nmea("GPGGA,120000,3330.000,S,07030.000,W,1,08,0.9,21.0,M,46.9,M,,"))
        Using form As frmMain = OpenMainForm(GpsDevice:=device)
            Click(form, "Start")
            ' After the first fix only the last GGA changes the altitude, so 21.00 m means the
            ' whole file was read: the altered RMC no longer matches its checksum, one RMC has
            ' none, GPXYZ is unknown and one RMC is marked V.
            Pump(Function() Nav(form).Altitude = "21.00 m")
            ' The hemisphere shows as a letter after positive degrees, from 3330.000,S and
            ' 07030.000,W.
            Assert.Equal("33°30'0""S", Nav(form).Latitude)
            Assert.Equal("70°30'0""W", Nav(form).Longitude)
            Assert.Equal("10.00 kn", Nav(form).Speed)
            Assert.Equal("200.0°", Nav(form).Direction)
        End Using
    End Sub

End Class
