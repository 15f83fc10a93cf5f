' Stand-in for GeoFramework's GPS part: device detection and the NMEA 0183 interpreter.
' The GPS receiver itself is stood in by the path in the environment variable GPS_DEVICE: a
' serial port, a named pipe or a file of recorded sentences, read line by line.
Imports System.Globalization
Imports System.IO
Imports System.Threading

Namespace GeoFramework.Gps.IO

    Public Class Device
        Public ReadOnly Path As String
        Public ReadOnly IsGpsDevice As Boolean

        Friend Sub New(ByVal Path As String, ByVal IsGpsDevice As Boolean)
            Me.Path = Path
            Me.IsGpsDevice = IsGpsDevice
        End Sub

        Friend Function Open() As Stream
            Return New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        End Function
    End Class

    Public Class DeviceEventArgs : Inherits EventArgs
        Public ReadOnly Device As Device
        Public Sub New(ByVal Device As Device)
            Me.Device = Device
        End Sub
    End Class

    Public NotInheritable Class Devices
        Public Shared Event DeviceDetectionStarted As EventHandler
        Public Shared Event DeviceDetected As EventHandler(Of DeviceEventArgs)
        Public Shared Event DeviceDetectionCompleted As EventHandler

        ''' <summary>The GPS devices found so far.</summary>
        Public Shared ReadOnly GpsDevices As New List(Of Device)

        ''' <summary>Returns at once; the detection runs on a background thread.</summary>
        Public Shared Sub BeginDetection()
            Dim detection As New Thread(AddressOf Detect)
            detection.IsBackground = True
            detection.Start()
        End Sub

        Private Shared Sub Detect()
            RaiseEvent DeviceDetectionStarted(Nothing, EventArgs.Empty)
            Dim path As String = Environment.GetEnvironmentVariable("GPS_DEVICE")
            If Not String.IsNullOrEmpty(path) AndAlso System.IO.File.Exists(path) Then
                Dim found As New Device(path, True)
                GpsDevices.Add(found)
                RaiseEvent DeviceDetected(Nothing, New DeviceEventArgs(found))
            End If
            RaiseEvent DeviceDetectionCompleted(Nothing, EventArgs.Empty)
        End Sub
    End Class

End Namespace

Namespace GeoFramework.Gps.Nmea

    ''' <summary>
    ''' Reads NMEA 0183 sentences from a device on a background thread. GGA gives position and
    ''' altitude, RMC position, speed and course. Recorded sentences are played back at the pace
    ''' of their UTC times.
    ''' </summary>
    Public Class NmeaInterpreter
        Implements IDisposable

        Public Event PositionReceived As EventHandler(Of PositionEventArgs)
        Public Event PositionChanged As EventHandler(Of PositionEventArgs)
        Public Event AltitudeReceived As EventHandler(Of DistanceEventArgs)
        Public Event AltitudeChanged As EventHandler(Of DistanceEventArgs)
        Public Event SpeedReceived As EventHandler(Of SpeedEventArgs)
        Public Event SpeedChanged As EventHandler(Of SpeedEventArgs)
        Public Event BearingReceived As EventHandler(Of AzimuthEventArgs)
        Public Event BearingChanged As EventHandler(Of AzimuthEventArgs)

        Private m_Position As Position
        Private m_Altitude As Distance
        Private m_Speed As Speed
        Private m_Bearing As Azimuth
        Private m_Paused As Boolean
        Private m_Stop As New ManualResetEvent(True)
        ' The first sentence time of a reading and the clock started with it.
        Private m_FirstTime As TimeSpan
        Private m_Clock As Stopwatch

        Public ReadOnly Property Position As Position
            Get
                Return m_Position
            End Get
        End Property

        ''' <summary>Starts reading the first device that detection found.</summary>
        Public Sub Start()
            Start(IO.Devices.GpsDevices(0))
        End Sub

        Public Sub Start(ByVal Device As IO.Device)
            [Stop]()
            Dim reader As New StreamReader(Device.Open(), Text.Encoding.ASCII)
            Dim stopSignal As New ManualResetEvent(False)
            m_Stop = stopSignal
            m_Paused = False
            m_Clock = Nothing
            Dim reading As New Thread(Sub() Read(reader, stopSignal))
            reading.IsBackground = True
            reading.Start()
        End Sub

        Public Sub Pause()
            m_Paused = True
        End Sub

        Public Sub [Resume]()
            m_Paused = False
        End Sub

        ''' <summary>Ends the reading; the reading thread closes the device.</summary>
        Public Sub [Stop]()
            m_Stop.Set()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

        Private Sub Read(ByVal Reader As StreamReader, ByVal StopSignal As ManualResetEvent)
            Try
                Dim line As String = Reader.ReadLine()
                Do Until line Is Nothing OrElse StopSignal.WaitOne(0)
                    Interpret(line, StopSignal)
                    line = Reader.ReadLine()
                Loop
            Catch ex As Exception
                ' A device that fails, or a subscriber that throws, ends the reading.
            Finally
                Reader.Close()
            End Try
        End Sub

        ''' <summary>Checks the *hh checksum and reads GGA and RMC; any other sentence is skipped.</summary>
        Private Sub Interpret(ByVal Sentence As String, ByVal StopSignal As WaitHandle)
            Sentence = Sentence.Trim()
            Dim star As Integer = Sentence.IndexOf("*"c)
            If Not Sentence.StartsWith("$") OrElse star < 1 Then Return
            Dim body As String = Sentence.Substring(1, star - 1)
            Dim sum As Integer = 0
            For Each c As Char In body
                sum = sum Xor AscW(c)
            Next
            If Not String.Equals(sum.ToString("X2"), Sentence.Substring(star + 1), StringComparison.OrdinalIgnoreCase) Then Return

            Dim f() As String = body.Split(","c)
            If f(0).Length <> 5 Then Return
            Select Case f(0).Substring(2)
                Case "GGA" ' time, lat, N/S, lon, E/W, quality, satellites, HDOP, altitude, M, ...
                    If f.Length < 11 OrElse Not WaitFor(f(1), StopSignal) Then Return
                    SetPosition(f(2), f(3), f(4), f(5))
                    If f(9) <> "" Then SetAltitude(New Distance(ToDouble(f(9)), DistanceUnit.Meters))
                Case "RMC" ' time, status, lat, N/S, lon, E/W, speed in knots, course, date, ...
                    If f.Length < 9 OrElse f(2) <> "A" OrElse Not WaitFor(f(1), StopSignal) Then Return
                    SetPosition(f(3), f(4), f(5), f(6))
                    If f(7) <> "" Then SetSpeed(New Speed(ToDouble(f(7)), SpeedUnit.Knots))
                    If f(8) <> "" Then SetBearing(New Azimuth(ToDouble(f(8))))
            End Select
        End Sub

        ''' <summary>
        ''' Waits until the sentence's hhmmss time is as far from the first one as the clock is,
        ''' so a recording plays back at its pace; a live device is never ahead. False: paused or
        ''' stopped, the sentence raises nothing.
        ''' </summary>
        Private Function WaitFor(ByVal Time As String, ByVal StopSignal As WaitHandle) As Boolean
            Dim t As TimeSpan
            If TimeSpan.TryParseExact(Time.Split("."c)(0), "hhmmss", CultureInfo.InvariantCulture, t) Then
                If m_Clock Is Nothing Then
                    m_FirstTime = t
                    m_Clock = Stopwatch.StartNew()
                End If
                Dim wait As TimeSpan = t - m_FirstTime - m_Clock.Elapsed
                If wait > TimeSpan.Zero AndAlso StopSignal.WaitOne(wait) Then Return False
            End If
            Return Not m_Paused AndAlso Not StopSignal.WaitOne(0)
        End Function

        Private Shared Function ToDouble(ByVal Value As String) As Double
            Return Double.Parse(Value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>ddmm.mmmm (or dddmm.mmmm) to signed decimal degrees.</summary>
        Private Shared Function ToDegrees(ByVal Value As String, ByVal Negative As Boolean) As Double
            Dim raw As Double = ToDouble(Value)
            Dim deg As Double = Math.Floor(raw / 100)
            Dim result As Double = deg + (raw - deg * 100) / 60
            Return If(Negative, -result, result)
        End Function

        Private Sub SetPosition(ByVal Lat As String, ByVal LatHemisphere As String, ByVal Lon As String, ByVal LonHemisphere As String)
            If Lat = "" OrElse Lon = "" Then Return
            Dim value As New Position(New Latitude(ToDegrees(Lat, LatHemisphere = "S")), New Longitude(ToDegrees(Lon, LonHemisphere = "W")))
            Dim changed As Boolean = Not value.Equals(m_Position)
            m_Position = value
            RaiseEvent PositionReceived(Me, New PositionEventArgs(value))
            If changed Then RaiseEvent PositionChanged(Me, New PositionEventArgs(value))
        End Sub

        Private Sub SetAltitude(ByVal Value As Distance)
            Dim changed As Boolean = Not Value.Equals(m_Altitude)
            m_Altitude = Value
            RaiseEvent AltitudeReceived(Me, New DistanceEventArgs(Value))
            If changed Then RaiseEvent AltitudeChanged(Me, New DistanceEventArgs(Value))
        End Sub

        Private Sub SetSpeed(ByVal Value As Speed)
            Dim changed As Boolean = Not Value.Equals(m_Speed)
            m_Speed = Value
            RaiseEvent SpeedReceived(Me, New SpeedEventArgs(Value))
            If changed Then RaiseEvent SpeedChanged(Me, New SpeedEventArgs(Value))
        End Sub

        Private Sub SetBearing(ByVal Value As Azimuth)
            Dim changed As Boolean = Not Value.Equals(m_Bearing)
            m_Bearing = Value
            RaiseEvent BearingReceived(Me, New AzimuthEventArgs(Value))
            If changed Then RaiseEvent BearingChanged(Me, New AzimuthEventArgs(Value))
        End Sub
    End Class

End Namespace
