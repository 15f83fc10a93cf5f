' Stand-in for GeoFramework, a GPS library that no registry serves: the positions, distances,
' speeds and bearings that the program shows, with only the members that it calls.
Imports System.Globalization

Namespace GeoFramework

    Public Enum DistanceUnit
        Meters
        Kilometers
        Feet
        StatuteMiles
    End Enum

    Public Enum SpeedUnit
        Knots
        KilometersPerHour
        MetersPerSecond
        StatuteMilesPerHour
        FeetPerSecond
    End Enum

    Friend Module Units
        ' Metres per unit, in the order of DistanceUnit, and metres per second per unit, in the
        ' order of SpeedUnit.
        Friend ReadOnly DistanceFactors() As Double = {1, 1000, 0.3048, 1609.344}
        Friend ReadOnly DistanceNames() As String = {"m", "km", "ft", "mi"}
        Friend ReadOnly SpeedFactors() As Double = {1852 / 3600, 1 / 3.6, 1, 1609.344 / 3600, 0.3048}
        Friend ReadOnly SpeedNames() As String = {"kn", "km/h", "m/s", "mph", "ft/s"}

        ''' <summary>Formats the number; a U in the format stands for the unit's abbreviation.</summary>
        Friend Function FormatValue(ByVal Value As Double, ByVal Format As String, ByVal Unit As String) As String
            Return Value.ToString(Format.Replace("U", """" & Unit & """"), CultureInfo.CurrentCulture)
        End Function
    End Module

    Public Structure Latitude
        Private ReadOnly m_Degrees As Double

        Public Sub New(ByVal DecimalDegrees As Double)
            m_Degrees = DecimalDegrees
        End Sub

        Public ReadOnly Property DecimalDegrees As Double
            Get
                Return m_Degrees
            End Get
        End Property
    End Structure

    Public Structure Longitude
        Private ReadOnly m_Degrees As Double

        Public Sub New(ByVal DecimalDegrees As Double)
            m_Degrees = DecimalDegrees
        End Sub

        Public ReadOnly Property DecimalDegrees As Double
            Get
                Return m_Degrees
            End Get
        End Property
    End Structure

    Public Structure Position
        Private Const EarthRadius As Double = 6371008.8 ' mean radius in metres
        Private ReadOnly m_Latitude As Latitude
        Private ReadOnly m_Longitude As Longitude

        Public Sub New(ByVal Latitude As Latitude, ByVal Longitude As Longitude)
            m_Latitude = Latitude
            m_Longitude = Longitude
        End Sub

        Public ReadOnly Property Latitude As Latitude
            Get
                Return m_Latitude
            End Get
        End Property

        Public ReadOnly Property Longitude As Longitude
            Get
                Return m_Longitude
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_Latitude.DecimalDegrees = 0 AndAlso m_Longitude.DecimalDegrees = 0
            End Get
        End Property

        Public ReadOnly Property IsInvalid As Boolean
            Get
                Return Double.IsNaN(m_Latitude.DecimalDegrees) OrElse Double.IsNaN(m_Longitude.DecimalDegrees) _
                    OrElse Math.Abs(m_Latitude.DecimalDegrees) > 90 OrElse Math.Abs(m_Longitude.DecimalDegrees) > 180
            End Get
        End Property

        ''' <summary>The great-circle distance (haversine formula on a sphere).</summary>
        Public Function DistanceTo(ByVal Destination As Position) As Distance
            Dim lat1 As Double = m_Latitude.DecimalDegrees * Math.PI / 180
            Dim lat2 As Double = Destination.Latitude.DecimalDegrees * Math.PI / 180
            Dim dLat As Double = lat2 - lat1
            Dim dLon As Double = (Destination.Longitude.DecimalDegrees - m_Longitude.DecimalDegrees) * Math.PI / 180
            Dim h As Double = Math.Sin(dLat / 2) ^ 2 + Math.Cos(lat1) * Math.Cos(lat2) * Math.Sin(dLon / 2) ^ 2
            Return New Distance(2 * EarthRadius * Math.Asin(Math.Min(1, Math.Sqrt(h))), DistanceUnit.Meters)
        End Function

        ''' <summary>The time to reach Destination at Speed.</summary>
        Public Function TimeTo(ByVal Destination As Position, ByVal Speed As Speed) As TimeSpan
            Return TimeSpan.FromSeconds(DistanceTo(Destination).Meters / Speed.MetersPerSecond)
        End Function
    End Structure

    Public Structure Distance
        Private ReadOnly m_Value As Double
        Private ReadOnly m_Unit As DistanceUnit

        Public Sub New(ByVal Value As Double, ByVal Unit As DistanceUnit)
            m_Value = Value
            m_Unit = Unit
        End Sub

        Friend ReadOnly Property Meters As Double
            Get
                Return m_Value * DistanceFactors(m_Unit)
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_Value = 0
            End Get
        End Property

        Public ReadOnly Property IsInvalid As Boolean
            Get
                Return Double.IsNaN(m_Value) OrElse Double.IsInfinity(m_Value)
            End Get
        End Property

        ''' <summary>Metres, or kilometres from 1000 m on.</summary>
        Public Function ToMetricUnitType() As Distance
            Dim unit As DistanceUnit = If(Math.Abs(Meters) >= 1000, DistanceUnit.Kilometers, DistanceUnit.Meters)
            Return New Distance(Meters / DistanceFactors(unit), unit)
        End Function

        ''' <summary>Feet, or statute miles from one mile on.</summary>
        Public Function ToImperialUnitType() As Distance
            Dim unit As DistanceUnit = If(Math.Abs(Meters) >= DistanceFactors(DistanceUnit.StatuteMiles), DistanceUnit.StatuteMiles, DistanceUnit.Feet)
            Return New Distance(Meters / DistanceFactors(unit), unit)
        End Function

        Public Overloads Function ToString(ByVal Format As String) As String
            Return FormatValue(m_Value, Format, DistanceNames(m_Unit))
        End Function
    End Structure

    Public Structure Speed
        Private ReadOnly m_Value As Double
        Private ReadOnly m_Unit As SpeedUnit

        Public Sub New(ByVal Value As Double, ByVal Unit As SpeedUnit)
            m_Value = Value
            m_Unit = Unit
        End Sub

        Friend ReadOnly Property MetersPerSecond As Double
            Get
                Return m_Value * SpeedFactors(m_Unit)
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_Value = 0
            End Get
        End Property

        Public ReadOnly Property IsInvalid As Boolean
            Get
                Return Double.IsNaN(m_Value) OrElse Double.IsInfinity(m_Value)
            End Get
        End Property

        Private Function ToUnit(ByVal Unit As SpeedUnit) As Speed
            Return New Speed(MetersPerSecond / SpeedFactors(Unit), Unit)
        End Function

        Public Function ToKnots() As Speed
            Return ToUnit(SpeedUnit.Knots)
        End Function

        Public Function ToKilometersPerHour() As Speed
            Return ToUnit(SpeedUnit.KilometersPerHour)
        End Function

        Public Function ToMetersPerSecond() As Speed
            Return ToUnit(SpeedUnit.MetersPerSecond)
        End Function

        Public Function ToStatuteMilesPerHour() As Speed
            Return ToUnit(SpeedUnit.StatuteMilesPerHour)
        End Function

        Public Function ToFeetPerSecond() As Speed
            Return ToUnit(SpeedUnit.FeetPerSecond)
        End Function

        Public Overloads Function ToString(ByVal Format As String) As String
            Return FormatValue(m_Value, Format, SpeedNames(m_Unit))
        End Function
    End Structure

    Public Structure Azimuth
        Private ReadOnly m_Degrees As Double

        Public Sub New(ByVal DecimalDegrees As Double)
            m_Degrees = DecimalDegrees
        End Sub

        Public ReadOnly Property DecimalDegrees As Double
            Get
                Return m_Degrees
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_Degrees = 0
            End Get
        End Property

        Public ReadOnly Property IsInvalid As Boolean
            Get
                Return Double.IsNaN(m_Degrees) OrElse m_Degrees < 0 OrElse m_Degrees > 360
            End Get
        End Property
    End Structure

    Public Class PositionEventArgs : Inherits EventArgs
        Public ReadOnly Position As Position
        Public Sub New(ByVal Position As Position)
            Me.Position = Position
        End Sub
    End Class

    Public Class DistanceEventArgs : Inherits EventArgs
        Public ReadOnly Distance As Distance
        Public Sub New(ByVal Distance As Distance)
            Me.Distance = Distance
        End Sub
    End Class

    Public Class SpeedEventArgs : Inherits EventArgs
        Public ReadOnly Speed As Speed
        Public Sub New(ByVal Speed As Speed)
            Me.Speed = Speed
        End Sub
    End Class

    Public Class AzimuthEventArgs : Inherits EventArgs
        Public ReadOnly Azimuth As Azimuth
        Public Sub New(ByVal Azimuth As Azimuth)
            Me.Azimuth = Azimuth
        End Sub
    End Class

End Namespace
