' Wraps a GeoFramework NMEA interpreter and re-raises its position, altitude, speed and bearing
' updates as this class's own events, dropping values that are empty or invalid. The constructor
' subscribes to the library's shared device-detection events. StartTracking either starts the
' reader directly when devices are already known or begins detection; each detected GPS device
' then starts the reader, and a detection pass ending with no devices raises NoDeviceFound. Status
' and error text reach callers only through StatusChanged and ErrorReceived.
Imports GeoFramework

Namespace Tools
    Public Class GPS
        Public Event PositionReceived(ByVal Pos As Position)
        Public Event AltitudeReceived(ByVal Altitude As Distance)
        Public Event SpeedReceived(ByVal Vel As Speed)
        Public Event BearingReceived(ByVal Bearing As Azimuth)
        Public Event StatusChanged(ByVal Message As String)
        Public Event ErrorReceived(ByVal Message As String)
        Public Event NoDeviceFound()
        ''' <summary>
        ''' These delegate types share the signatures of StatusChanged and PositionReceived.
        ''' </summary>
        Public Delegate Sub DelgStatusChanged(ByVal Message As String)
        Public Delegate Sub DelgPositionReceived(ByVal Pos As Position)

        Private WithEvents m_GpsReader As GeoFramework.Gps.Nmea.NmeaInterpreter

        Public Sub New()
            m_GpsReader = New GeoFramework.Gps.Nmea.NmeaInterpreter

            AddHandler GeoFramework.Gps.IO.Devices.DeviceDetected, AddressOf DeviceDetected
            AddHandler GeoFramework.Gps.IO.Devices.DeviceDetectionStarted, AddressOf DeviceDetectionStarted
            AddHandler GeoFramework.Gps.IO.Devices.DeviceDetectionCompleted, AddressOf DeviceDetectionCompleted
        End Sub

        Public ReadOnly Property GPSReader() As GeoFramework.Gps.Nmea.NmeaInterpreter
            Get
                Return m_GpsReader
            End Get
        End Property

        Public Sub StartTracking()
            ' With no known devices the reader is not started here; it starts later from
            ' DeviceDetected once detection finds a GPS device.
            If GeoFramework.Gps.IO.Devices.GpsDevices.Count = 0 Then
                GeoFramework.Gps.IO.Devices.BeginDetection()
            Else
                m_GpsReader.Start()
            End If
        End Sub

        Public Sub PauseTracking()
            ' Pause and resume go through GPSReader, which returns the same interpreter that
            ' m_GpsReader holds.
            Me.GPSReader.Pause()
        End Sub

        Public Sub ResumeTracking()
            Me.GPSReader.Resume()
        End Sub

        Public Sub StopTracking()
            m_GpsReader.Stop()
        End Sub

        ''' <summary>
        ''' Runs for every detected device, and each one reporting IsGpsDevice calls Start again.
        ''' Start failures are reported through ErrorReceived rather than thrown into the library
        ''' code that raised the event.
        ''' </summary>
        Private Sub DeviceDetected(ByVal sender As Object, ByVal e As GeoFramework.Gps.IO.DeviceEventArgs)
            If (e.Device.IsGpsDevice) Then
                RaiseEvent StatusChanged("Get Position...")

                Try
                    m_GpsReader.Start(e.Device)
                Catch ex As Exception
                    RaiseEvent ErrorReceived(ex.Message)
                End Try
            End If
        End Sub

        Private Sub DeviceDetectionStarted(ByVal sender As Object, ByVal e As System.EventArgs)
            RaiseEvent StatusChanged("Searching GPS...")
        End Sub

        Private Sub DeviceDetectionCompleted(ByVal sender As Object, ByVal e As System.EventArgs)
            ' NoDeviceFound fires only when the finished detection pass leaves the library's
            ' device list empty.
            If GeoFramework.Gps.IO.Devices.GpsDevices.Count = 0 Then RaiseEvent NoDeviceFound()
        End Sub

        ''' <summary>
        ''' The Changed and Received events of each quantity both feed the same outward event
        ''' through the same IsEmpty and IsInvalid filter, so subscribers cannot tell which library
        ''' event produced a value.
        ''' </summary>
        Private Sub m_GpsReader_PositionChanged(ByVal sender As Object, ByVal e As GeoFramework.PositionEventArgs) Handles m_GpsReader.PositionChanged
            If Not e.Position.IsEmpty AndAlso Not e.Position.IsInvalid Then RaiseEvent PositionReceived(e.Position)
        End Sub

        Private Sub m_GpsReader_PositionReceived(ByVal sender As Object, ByVal e As GeoFramework.PositionEventArgs) Handles m_GpsReader.PositionReceived
            If Not e.Position.IsEmpty AndAlso Not e.Position.IsInvalid Then RaiseEvent PositionReceived(e.Position)
        End Sub

        Private Sub m_GpsReader_AltitudeChanged(ByVal sender As Object, ByVal e As GeoFramework.DistanceEventArgs) Handles m_GpsReader.AltitudeChanged
            If Not e.Distance.IsEmpty AndAlso Not e.Distance.IsInvalid Then RaiseEvent AltitudeReceived(e.Distance)
        End Sub

        Private Sub m_GpsReader_AltitudeReceived(ByVal sender As Object, ByVal e As GeoFramework.DistanceEventArgs) Handles m_GpsReader.AltitudeReceived
            If Not e.Distance.IsEmpty AndAlso Not e.Distance.IsInvalid Then RaiseEvent AltitudeReceived(e.Distance)
        End Sub

        Private Sub m_GpsReader_SpeedChanged(ByVal sender As Object, ByVal e As GeoFramework.SpeedEventArgs) Handles m_GpsReader.SpeedChanged
            If Not e.Speed.IsEmpty AndAlso Not e.Speed.IsInvalid Then RaiseEvent SpeedReceived(e.Speed)
        End Sub

        Private Sub m_GpsReader_SpeedReceived(ByVal sender As Object, ByVal e As GeoFramework.SpeedEventArgs) Handles m_GpsReader.SpeedReceived
            If Not e.Speed.IsEmpty AndAlso Not e.Speed.IsInvalid Then RaiseEvent SpeedReceived(e.Speed)
        End Sub

        Private Sub m_GpsReader_BearingChanged(ByVal sender As Object, ByVal e As GeoFramework.AzimuthEventArgs) Handles m_GpsReader.BearingChanged
            If Not e.Azimuth.IsEmpty AndAlso Not e.Azimuth.IsInvalid Then RaiseEvent BearingReceived(e.Azimuth)
        End Sub

        Private Sub m_GpsReader_BearingReceived(ByVal sender As Object, ByVal e As GeoFramework.AzimuthEventArgs) Handles m_GpsReader.BearingReceived
            If Not e.Azimuth.IsEmpty AndAlso Not e.Azimuth.IsInvalid Then RaiseEvent BearingReceived(e.Azimuth)
        End Sub
    End Class


End Namespace
