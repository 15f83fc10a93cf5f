' Converts coordinates between degree-minute-second text such as 12°30'36"S and signed decimal
' degrees, and builds map links from decimal values. Text is parsed by finding the °, ' and "
' markers and reading the numbers between them, with the trailing letter as hemisphere.
' DoubleToWG84 writes the same layout that WG84ToDouble and GetDMS read, and FormatWG84 rewrites
' looser user input into it.
Namespace Converter
    Public Class Geo

#Region "Dec <-> GPS"
        ''' <summary>
        ''' Parses d°m's"H into decimal degrees. For example, 12°30'36"S gives 12 + 30/60 + 36/3600
        ''' = 12.51, returned as -12.51. All three markers are required: a missing one gives a
        ''' negative Mid length or an unparsable part, and the catch turns that into 0, so 0 also
        ''' signals failure.
        ''' </summary>
        Public Shared Function WG84ToDouble(ByVal Coordinate As String) As Double
            Dim nfi As System.Globalization.NumberFormatInfo = System.Globalization.NumberFormatInfo.CurrentInfo

            Try
                Dim dblGrad As Double
                Dim dblMin As Double
                Dim dblSec As Double
                Dim CharPositionGrad As Long
                Dim CharPositionMin As Long
                Dim CharPositionSec As Long
                Dim Hemisphere As String

                Dim dblRet As Double = 0
                ' Both period and comma become the current culture's separator, so Double.Parse
                ' accepts either form in any culture.
                Coordinate = Replace(Coordinate, ".", nfi.NumberDecimalSeparator)
                Coordinate = Replace(Coordinate, ",", nfi.NumberDecimalSeparator)

                CharPositionGrad = InStr(1, Coordinate, "°")
                CharPositionMin = InStr(1, Coordinate, "'")
                CharPositionSec = InStr(1, Coordinate, """")

                dblGrad = Double.Parse(Mid(Coordinate, 1, CharPositionGrad - 1))
                dblMin = Double.Parse(Mid(Coordinate, CharPositionGrad + 1, CharPositionMin - CharPositionGrad - 1))
                dblSec = Double.Parse(Mid(Coordinate, CharPositionMin + 1, CharPositionSec - CharPositionMin - 1))
                Hemisphere = Right(Coordinate, 1)

                dblRet = dblGrad + dblMin / 60 + dblSec / 3600

                ' The letter is matched case-sensitively, so a lowercase or unknown last character
                ' leaves the value positive.
                Select Case Hemisphere
                    Case "N"
                        WG84ToDouble = dblRet
                    Case "S"
                        WG84ToDouble = -dblRet
                    Case "E"
                        WG84ToDouble = dblRet
                    Case "W"
                        WG84ToDouble = -dblRet
                    Case Else
                        WG84ToDouble = dblRet
                End Select
            Catch ex As Exception
                WG84ToDouble = 0
            End Try
        End Function

        ''' <summary>
        ''' This is the reverse of WG84ToDouble. The parts come from the absolute value, and the
        ''' sign only picks the letter, so zero gets N or E. For example, latitude -12.51 gives 12°,
        ''' then 0.51×60 = 30.6 gives 30', and 0.6×60 = 36 gives 12°30'36"S.
        ''' </summary>
        Public Shared Function DoubleToWG84(ByVal Coordinate As Double, ByVal CoordType As eCoordinateType) As String
            Dim dblDeg As Double
            Dim dblMin As Double
            Dim dblSec As Double
            Dim strRet As String
            dblDeg = Truncate(Math.Abs(Coordinate))
            dblMin = Truncate((Math.Abs(Coordinate) - dblDeg) * 60)
            ' Seconds keep at most two decimals. Seconds that round to 60 carry into the minute,
            ' and 60 minutes into the degree.
            dblSec = Math.Round(((Math.Abs(Coordinate) - dblDeg) * 60 - dblMin) * 60, 2)
            ' Carry example: 10.99999999 gives 10° and 59'. The seconds, about 59.99999964, round
            ' to 60 and become 0, and the resulting 60 minutes roll over into 11°0'0".
            If dblSec = 60 Then
                dblSec = 0
                dblMin = dblMin + 1
            End If
            If dblMin = 60 Then
                dblMin = 0
                dblDeg = dblDeg + 1
            End If

            ' Degrees and minutes are whole, so ToString adds no separator. Only the seconds can
            ' hold a fraction, and they pass through Format.CommaToPeriod.
            strRet = dblDeg.ToString & "°" & dblMin.ToString & "'" & Format.CommaToPeriod(dblSec) & """"

            If CoordType = eCoordinateType.Latitude Then
                If Math.Sign(Coordinate) = -1 Then
                    strRet = strRet & "S"
                Else
                    strRet = strRet & "N"
                End If
            Else
                If Math.Sign(Coordinate) = -1 Then
                    strRet = strRet & "W"
                Else
                    strRet = strRet & "E"
                End If
            End If

            DoubleToWG84 = strRet
        End Function

        ''' <summary>
        ''' Parts whose marker is missing stay 0, and parsing errors give an empty string. For
        ''' example, "12,5" as latitude becomes 12.5°0'0"N.
        ''' </summary>
        Public Shared Function FormatWG84(ByVal Coordinate As String, ByVal CoordType As eCoordinateType) As String
            Try
                Dim dblGrad As Double
                Dim dblMin As Double
                Dim dblSec As Double
                Dim CharPositionGrad As Long
                Dim CharPositionMin As Long
                Dim CharPositionSec As Long
                Dim Hemisphere As String
                Dim strRet As String = ""

                ' Val reads only a period as decimal point, whatever the culture, and stops at the
                ' first other character, so commas become periods first.
                Coordinate = Replace(Coordinate, ",", ".")

                ' A bare number is taken as degrees, with a period as decimal point in any culture.
                If Double.TryParse(Coordinate, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing) Then
                    dblGrad = Val(Coordinate)
                End If

                CharPositionGrad = InStr(1, Coordinate, "°")
                CharPositionMin = InStr(1, Coordinate, "'")
                CharPositionSec = InStr(1, Coordinate, """")

                If CharPositionGrad > 0 Then
                    dblGrad = Val(Mid(Coordinate, 1, CharPositionGrad - 1))
                End If

                If CharPositionMin > 0 Then
                    ' With no degree marker, CharPositionGrad is 0, so the minutes are read from
                    ' the start: "30'N" gives 30 minutes.
                    dblMin = Val(Mid(Coordinate, CharPositionGrad + 1, CharPositionMin - CharPositionGrad - 1))
                End If

                If CharPositionSec > 0 Then
                    ' Without a minute marker the seconds follow the degree marker.
                    If CharPositionMin = 0 Then CharPositionMin = CharPositionGrad
                    dblSec = Val(Mid(Coordinate, CharPositionMin + 1, CharPositionSec - CharPositionMin - 1))
                End If

                ' Unlike in WG84ToDouble, the letter is upper-cased. Any other last character,
                ' such as a digit or a quote, becomes N for latitude or E for longitude.
                Hemisphere = UCase(Right(Coordinate, 1))
                If CoordType = eCoordinateType.Latitude Then
                    Select Case Hemisphere
                        Case "N"
                        Case "S"
                        Case Else
                            Hemisphere = "N"
                    End Select
                End If
                If CoordType = eCoordinateType.Longitude Then
                    Select Case Hemisphere
                        Case "E"
                        Case "W"
                        Case Else
                            Hemisphere = "E"
                    End Select
                End If

                'Scheibe wieder zusammen
                If dblGrad = 0 And dblMin = 0 And dblSec = 0 Then
                    ' All-zero input, including an empty string, yields an empty result rather
                    ' than 0°0'0"N.
                    strRet = ""
                Else
                    strRet = dblGrad & "°" & dblMin & "'" & dblSec & """" & Hemisphere
                    ' Concatenating Doubles follows the current culture, so any comma decimal
                    ' separators are turned back into periods.
                    strRet = Replace(strRet, ",", ".")
                End If

                FormatWG84 = strRet
            Catch ex As Exception
                FormatWG84 = ""
            End Try
        End Function

#End Region

#Region "Coordinate in decimal degree"
        Public Enum Direction As Integer
            N = 0
            S = 1
            E = 2
            W = 3
        End Enum

        ''' <summary>
        ''' Keeps the hemisphere in Dir instead of folding it into the sign as WG84ToDouble does.
        ''' </summary>
        Public Structure Coordinate
            Dim Deg As Double
            Dim Min As Double
            Dim Sec As Double
            Dim Dir As Direction
        End Structure

        ''' <summary>
        ''' Splits d°m's"H, the form that WG84ToDouble reads, into its parts. Input that does not
        ''' parse gives 0°0'0"N.
        ''' </summary>
        Public Shared Function GetDMS(ByVal Coord As String) As Coordinate
            Dim dmsCoordinate As New Coordinate
            Dim nfi As System.Globalization.NumberFormatInfo = System.Globalization.NumberFormatInfo.CurrentInfo

            Try
                Coord = Replace(Replace(Coord, ".", nfi.NumberDecimalSeparator), ",", nfi.NumberDecimalSeparator)
                Dim CharPositionGrad As Integer = InStr(1, Coord, "°")
                Dim CharPositionMin As Integer = InStr(1, Coord, "'")
                Dim CharPositionSec As Integer = InStr(1, Coord, """")

                dmsCoordinate.Deg = Double.Parse(Mid(Coord, 1, CharPositionGrad - 1))
                dmsCoordinate.Min = Double.Parse(Mid(Coord, CharPositionGrad + 1, CharPositionMin - CharPositionGrad - 1))
                dmsCoordinate.Sec = Double.Parse(Mid(Coord, CharPositionMin + 1, CharPositionSec - CharPositionMin - 1))
                ' With ignoreCase set to True, "s" is accepted here, though WG84ToDouble would
                ' ignore it. A closing quote as the last character makes Enum.Parse throw, which
                ' lands in the catch.
                dmsCoordinate.Dir = System.Enum.Parse(GetType(Direction), Right(Coord, 1), True)
            Catch ex As Exception
                Return New Coordinate
            End Try

            Return dmsCoordinate
        End Function

        Public Shared Function GetDM() As Coordinate

        End Function
#End Region

#Region "Google Maps"
        Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double)
            ' The shorter overloads default to zoom 15, an empty location name and language "en".
            Return GetGoogleMapsURL(Lat, Lon, 15, "", "en")
        End Function

        Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double, ByVal ZoomLevel As Integer)
            Return GetGoogleMapsURL(Lat, Lon, ZoomLevel, "", "en")
        End Function

        Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double, ByVal ZoomLevel As Integer, ByVal LocationName As String)
            Return GetGoogleMapsURL(Lat, Lon, ZoomLevel, LocationName, "en")
        End Function

        Public Shared Function GetGoogleMapsURL(ByVal Lat As Double, ByVal Lon As Double, ByVal ZoomLevel As Integer, ByVal LocationName As String, ByVal LangCode As String) As String
            Dim strURL As String

            strURL = "http://maps.google.com/maps?f=q&hl=%Lang%&q=%Lat%,%Lon%&ie=UTF8&t=k&om=1&z=%Zoom%"

            strURL = Replace(strURL, "%Lang%", LangCode.ToLower)
            ' Coordinates pass through Format.CommaToPeriod because the q parameter already uses a
            ' comma between latitude and longitude.
            strURL = Replace(strURL, "%Lat%", Format.CommaToPeriod(Lat))
            strURL = Replace(strURL, "%Lon%", Format.CommaToPeriod(Lon))
            strURL = Replace(strURL, "%Zoom%", CStr(ZoomLevel))

            Return strURL
        End Function

        ''' <summary>
        ''' Returns False without starting anything when the executable is absent under the Program
        ''' Files folder. True only means Process.Start returned; a failing start throws to the
        ''' caller.
        ''' </summary>
        Public Shared Function ShowInGoogleMaps(ByVal Lat As Double, ByVal Lon As Double) As Boolean
            Dim objProcess As New Process
            Dim strFileName As String
            strFileName = Tools.File.GetSpecialFolder(Tools.File.CSIDL_PROGRAM_FILES) & "\GoogleMaps\GoogleMaps.exe"

            If Not System.IO.File.Exists(strFileName) Then Return False

            objProcess.StartInfo.FileName = strFileName
            objProcess.StartInfo.Arguments = String.Format("-URL ""?action=locn&a=@latlon:{0},{1}""", Format.CommaToPeriod(Lat), Format.CommaToPeriod(Lon))
            objProcess.Start()
            Return True
        End Function
#End Region

#Region "Helper"
        ''' <summary>
        ''' Rounds toward zero: 2.7 gives 2 and -2.7 gives -2, where Math.Floor would give -3.
        ''' </summary>
        Public Shared Function Truncate(ByVal Value As Double) As Double
            If Value < 0 Then
                Return Math.Ceiling(Value)
            End If

            Return Math.Floor(Value)
        End Function
#End Region

        Public Enum eCoordinateType
            Latitude
            Longitude
        End Enum

    End Class
End Namespace
