Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Data.SQLite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the tests to the program as a user meets it: the main window shown with a temporary
''' registry, its list clicked, its message boxes read and answered.
''' </summary>
Public Module TestHost
    Public ReadOnly TempDir As String = Path.Combine(Path.GetTempPath(), "alrevo-tests-" & Process.GetCurrentProcess().Id.ToString())
    Public Const Key As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Alrevo40"

    Sub New()
        Directory.CreateDirectory(TempDir)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(TempDir, "registry"))
    End Sub

    ''' <summary>Shows the main window as Main does; the settings are cleared unless KeepSettings.</summary>
    Public Function OpenMainForm(Optional ByVal Logbook As String = "", Optional ByVal GpsDevice As String = Nothing, Optional ByVal KeepSettings As Boolean = False) As frmMain
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        If Not KeepSettings Then Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Alrevo40", False)
        Registry.SetValue(Key, "LogFileSql", Logbook)
        Environment.SetEnvironmentVariable("GPS_DEVICE", GpsDevice)
        ' Detection is shared by the process: forget the devices and windows of earlier tests.
        GeoFramework.Gps.IO.Devices.GpsDevices.Clear()
        For Each name As String In {"DeviceDetectionStartedEvent", "DeviceDetectedEvent", "DeviceDetectionCompletedEvent"}
            GetType(GeoFramework.Gps.IO.Devices).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        Dim form As New frmMain
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Handles messages until Condition holds; fails after Seconds.</summary>
    Public Sub Pump(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Double = 10)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do Until Condition() OrElse clock.Elapsed.TotalSeconds > Seconds
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Assert.True(Condition(), "timed out")
    End Sub

    ''' <summary>Handles messages for Seconds.</summary>
    Public Sub Idle(ByVal Seconds As Double)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Pump(Function() clock.Elapsed.TotalSeconds > Seconds, Seconds + 5)
    End Sub

    ''' <summary>Runs Action and answers the message box that it shows; returns the box's text.</summary>
    Public Function MessageOf(ByVal Action As Action) As String
        Dim text As String = Nothing
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                If box Is Nothing Then Return
                text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                box.Close()
            End Sub
        timer.Start()
        Action()
        Pump(Function() text IsNot Nothing)
        timer.Dispose()
        Return text
    End Function

    ''' <summary>Clicks the list's button whose text starts with Text, as a user would.</summary>
    Public Sub Click(ByVal Form As frmMain, ByVal Text As String)
        Button(Form, Text).PerformClick()
        Application.DoEvents()
    End Sub

    Public Function Button(ByVal Form As frmMain, ByVal Text As String) As Button
        Dim found As Button = Form.senseListCtrl.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.StartsWith(Text))
        Assert.True(found IsNot Nothing, "no button " & Text & " among " & String.Join("|", Form.senseListCtrl.Controls.Cast(Of Control).Select(Function(c) c.Text)))
        Return found
    End Function

    Public Function Combo(ByVal Form As frmMain, ByVal Name As String) As StedySoft.SenseSDK.SensePanelComboItem
        Return Form.senseListCtrl(Name)
    End Function

    ''' <summary>The navigation panel (the status, position and navigation texts).</summary>
    Public Function Nav(ByVal Form As frmMain) As Object
        Return Form.senseListCtrl("lblNav")
    End Function

    ''' <summary>A sentence with its *hh checksum.</summary>
    Public Function Nmea(ByVal Body As String) As String
        Dim sum As Integer = 0
        For Each c As Char In Body
            sum = sum Xor AscW(c)
        Next
        Return "$" & Body & "*" & sum.ToString("X2") & vbCrLf
    End Function

    ''' <summary>One fix as a receiver sends it: GGA and RMC at 12:00:Second UTC.</summary>
    Public Function Fix(ByVal Second As Integer, ByVal Lat As String, ByVal Lon As String, Optional ByVal Alt As String = "12.5", Optional ByVal Knots As String = "10", Optional ByVal Course As String = "45") As String
        Dim t As String = "1200" & Second.ToString("00")
        Return Nmea("GPGGA," & t & "," & Lat & "," & Lon & ",1,08,0.9," & Alt & ",M,46.9,M,,") &
               Nmea("GPRMC," & t & ",A," & Lat & "," & Lon & "," & Knots & "," & Course & ",161226,,")
    End Function

    Public Function WriteFile(ByVal Name As String, ByVal Content As String) As String
        Dim file As String = Path.Combine(TempDir, Name)
        System.IO.File.WriteAllText(file, Content)
        Return file
    End Function

    ''' <summary>A logbook made from the shipped schema with the sites given as {Place, Lat, Lon}.</summary>
    Public Function NewLogbook(ParamArray Sites()() As String) As String
        Dim file As String = Path.Combine(TempDir, Guid.NewGuid().ToString() & ".db")
        Using conn As New SQLiteConnection("Data Source=" & file)
            conn.Open()
            Using cmd As New SQLiteCommand(System.IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logbook.sql")), conn)
                cmd.ExecuteNonQuery()
            End Using
            For i As Integer = 0 To Sites.Length - 1
                Using cmd As New SQLiteCommand("INSERT INTO Place (ID, Place, Lat, Lon, Rating, Comments) VALUES (@id, @place, @lat, @lon, @rating, @comments)", conn)
                    cmd.Parameters.AddWithValue("@id", i + 1)
                    cmd.Parameters.AddWithValue("@place", Sites(i)(0))
                    cmd.Parameters.AddWithValue("@lat", Sites(i)(1))
                    cmd.Parameters.AddWithValue("@lon", Sites(i)(2))
                    cmd.Parameters.AddWithValue("@rating", 3)
                    cmd.Parameters.AddWithValue("@comments", "old")
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return file
    End Function

    Public Function Rows(ByVal Logbook As String) As DataTable
        Dim table As New DataTable
        Using conn As New SQLiteConnection("Data Source=" & Logbook)
            Using adapter As New SQLiteDataAdapter("SELECT * FROM Place ORDER BY ID", conn)
                adapter.Fill(table)
            End Using
        End Using
        Return table
    End Function
End Module
