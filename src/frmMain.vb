' Shows live GPS readings, and the distance and arrival time to a chosen dive site, on one
' touch-list form, and saves the current position as a new or existing dive site in a logbook
' database. Load wires the menus, opens the logbook from a path in the registry, builds the list
' panels, fills the place combos from the database and then applies the stored unit settings;
' Closing writes those settings back. GPS events may come from another thread, so each handler
' marshals onto the UI thread before a private method updates the navigation panel. Lat and Lon
' keep the last fix for saving and for the map menu. Panels are found by the name strings given in
' InitSenseCtrl, so those names must match every lookup.
Imports GeoFramework.Gps

Imports StedySoft.SenseSDK
Imports StedySoft.SenseSDK.DrawingCE


Public Class frmMain

    ''' <summary>
    ''' Declared WithEvents so the clsGPS_ handlers below are wired by Handles; those handlers may
    ''' be raised off the UI thread.
    ''' </summary>
    Private WithEvents clsGPS As New Tools.GPS
    ''' <summary>
    ''' Opened only when the registry path points to an existing file; every database feature checks
    ''' IsOpen first and is hidden or skipped otherwise.
    ''' </summary>
    Private LogDB As New DBConn

    ''' <summary>
    ''' Shown when the form starts, after Stop, and after a missing device or a GPS error resets the
    ''' status.
    ''' </summary>
    Private DefaultStatusText As String = "Click on Start to get the position"
    ''' <summary>
    ''' Depth of the child page shown in the list: -1 is the top level, and each show or hide of
    ''' children moves it by one, which switches mnuExit between "Exit" and "Back".
    ''' </summary>
    Private ChildLevel As Integer = -1

    ''' <summary>
    ''' Last received position in decimal degrees, set by PositionReceived and read by SavePlace and
    ''' mnuGoogle_Click; both stay 0 until the first fix.
    ''' </summary>
    Private Lat As Double
    Private Lon As Double

    ''' <summary>
    ''' Stored in the registry by its member name, so renaming a member stops LoadSettings from
    ''' parsing a value saved earlier.
    ''' </summary>
    Private SpeedUnit As eSpeedUnit = eSpeedUnit.Knots
    Public Enum eSpeedUnit
        Knots
        Kmh
        Ms
        Mph
        Fts
    End Enum
    ''' <summary>
    ''' Stored as "1" or "0" under UnitDist.
    ''' </summary>
    Private DistImperial As Boolean = False

    ''' <summary>
    ''' These delegates let the event handlers pass their arguments to the UI-thread methods through
    ''' Invoke.
    ''' </summary>
    Public Delegate Sub DelgPositionReceived(ByVal Pos As GeoFramework.Position)
    Public Delegate Sub DelgAltitudeReceived(ByVal Altitude As GeoFramework.Distance)
    Public Delegate Sub DelgSpeedReceived(ByVal Vel As GeoFramework.Speed)
    Public Delegate Sub DelgBearingReceived(ByVal Bearing As GeoFramework.Azimuth)
    Public Delegate Sub DelgStatusChanged(ByVal Message As String)
    Public Delegate Sub DelgShowMessageBox(ByVal Message As String)

    Public Shared Sub Main()
        Application.Run(My.Forms.frmMain)
    End Sub

    ''' <summary>
    ''' OpenLogbook must run before InitSenseCtrl, which reads LogDB.IsOpen to hide the database
    ''' panels, and InitSenseCtrl must run before LoadPlaceList and LoadSettings, which fill
    ''' controls it creates or menus it checks.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandlers()
        OpenLogbook()
        InitSenseCtrl()
        LoadPlaceList()
        LoadSettings()
    End Sub

    ''' <summary>
    ''' Clears the list, closes the logbook if open, and then persists the chosen units for the next
    ''' LoadSettings.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        senseListCtrl.Clear()
        If LogDB.IsOpen Then
            LogDB.CloseDB()
        End If

        ' Settings
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Alrevo40", "UnitSpeed", SpeedUnit.ToString)
        ' DistImperial becomes "1" or "0", the same text LoadSettings hands to
        ' Converter.Format.ToBoolean.
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Alrevo40", "UnitDist", Converter.Format.ToBooleanString(DistImperial, "1", "0"))
    End Sub

    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        senseListCtrl.Dispose()
    End Sub

    ''' <summary>
    ''' All five speed items share one handler and both distance items share another; each handler
    ''' tells the items apart by their menu text.
    ''' </summary>
    Private Sub AddHandlers()
        ' Checkable Menuitems
        AddHandler mnuKn.Click, AddressOf mnuUnitSpeed_Click
        AddHandler mnuKmh.Click, AddressOf mnuUnitSpeed_Click
        AddHandler mnuMs.Click, AddressOf mnuUnitSpeed_Click
        AddHandler mnuMph.Click, AddressOf mnuUnitSpeed_Click
        AddHandler mnuFts.Click, AddressOf mnuUnitSpeed_Click
        AddHandler mnuDistMetric.Click, AddressOf mnuUnitDist_Click
        AddHandler mnuDistImperial.Click, AddressOf mnuUnitDist_Click
        AddHandler mnuGoogle.Click, AddressOf mnuGoogle_Click
    End Sub

    ''' <summary>
    ''' A missing registry value or a path to a file that does not exist leaves LogDB closed, and
    ''' the form then runs as a plain GPS display.
    ''' </summary>
    Private Sub OpenLogbook()

        Dim LogPath As String = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Alrevo40", "LogFileSql", "")

        If System.IO.File.Exists(LogPath) Then
            LogDB.DBFile = LogPath
            LogDB.OpenDB()
        End If

    End Sub

    ''' <summary>
    ''' Builds the panels in display order: destination combo, navigation panel, Start and Stop
    ''' buttons, and two expandable save pages. The names passed to each constructor are the keys
    ''' used by senseListCtrl(name) throughout the form, including for children nested inside the
    ''' save pages.
    ''' </summary>
    Private Sub InitSenseCtrl()

        senseListCtrl.MinimumMovement = 15
        senseListCtrl.ThreadSleep = 100
        senseListCtrl.Velocity = 0.9
        senseListCtrl.Springback = 0.35

        ' BeginUpdate and EndUpdate bracket all the AddItem calls so the list is laid out once at
        ' the end.
        senseListCtrl.BeginUpdate()

        ' Destination Item
        Dim ItemCmbDest As New SensePanelComboItem("cmbPlaceDest")
        ItemCmbDest.LabelText = "Destination (Navigation):"
        ' The database panels are hidden rather than left out, so name lookups on them still find
        ' an item when no logbook is open.
        ItemCmbDest.Visible = LogDB.IsOpen
        senseListCtrl.AddItem(ItemCmbDest)

        ' Navigation Panel
        Dim Nav As New SensePanelNavigation("lblNav")
        ' The navigation panel gets a taller height on VGA screens, giving OnRender room for its
        ' four text lines and the status line.
        If Resolution.ScreenIsVGA Then
            Nav.Height = 170
        Else
            Nav.Height = 90
        End If
        Nav.Status = DefaultStatusText
        senseListCtrl.AddItem(Nav)

        ' Start GPS Button
        Dim btnStart As New SensePanelButtonItem("btnStart")
        btnStart.Text = "Start"
        AddHandler btnStart.OnClick, AddressOf ButtonClick
        senseListCtrl.AddItem(btnStart)

        ' Stop GPS Button
        Dim btnStop As New SensePanelButtonItem("btnStop")
        btnStop.Text = "Stop"
        ' Stop stays disabled until Start is pressed; ButtonClick enables and disables it as
        ' tracking starts and stops.
        btnStop.Enabled = False
        AddHandler btnStop.OnClick, AddressOf ButtonClick
        senseListCtrl.AddItem(btnStop)

        ' Save new dive site Item
        Dim moreSaveNew As New SensePanelMoreItem("moreSaveNew")
        moreSaveNew.PrimaryText = "Add new site"
        moreSaveNew.SecondaryText = "Save as new dive site"
        moreSaveNew.Visible = LogDB.IsOpen
        ' Both save pages stay disabled until PositionReceived enables them, so a site is never
        ' saved before Lat and Lon hold a fix.
        moreSaveNew.Enabled = False
        Dim PlaceTxt As New SensePanelTextboxItem("txtPlace")
        PlaceTxt.LabelText = "Dive Site:"
        PlaceTxt.LayoutSytle = SenseTexboxLayoutStyle.SideBySide
        moreSaveNew.Children.Add(PlaceTxt)
        ' Rating
        Dim RatingCmb As New SensePanelComboItem("cmbRating")
        RatingCmb.LabelText = "Rating:"
        RatingCmb.Items.Add(New SensePanelComboItem.Item("No Rating", 0))
        RatingCmb.Items.Add(New SensePanelComboItem.Item("1 Star", 1))
        ' Item values 0 to 5 equal the star counts, and SavePlace writes the selected value
        ' straight into the Rating column.
        For i As Integer = 2 To 5
            RatingCmb.Items.Add(New SensePanelComboItem.Item(String.Concat(i.ToString, " Stars"), i))
        Next
        RatingCmb.SelectedIndex = 0
        moreSaveNew.Children.Add(RatingCmb)
        ' Comments
        Dim moreComments As New SensePanelMoreItem("moreComments")
        moreComments.PrimaryText = "Comments"
        Dim txtComments As New SensePanelTextboxItem("txtComments")
        txtComments.Multiline = True
        txtComments.WordWrap = True
        ' The comments box is as tall as the whole list, so it fills its own child page.
        txtComments.Height = senseListCtrl.Height
        moreComments.Children.Add(txtComments)
        moreSaveNew.Children.Add(moreComments)
        ' Save Button
        Dim btnSaveNew As New SensePanelButtonItem("btnSaveNew")
        btnSaveNew.Text = "Save"
        AddHandler btnSaveNew.OnClick, AddressOf ButtonClick
        moreSaveNew.Children.Add(btnSaveNew)
        senseListCtrl.AddItem(moreSaveNew)

        ' Save into existing dive site Item
        Dim moreSave As New SensePanelMoreItem("moreSave")
        moreSave.PrimaryText = "Update site"
        moreSave.SecondaryText = "Save into existing dive site"
        moreSave.Visible = LogDB.IsOpen
        moreSave.Enabled = False
        ' LoadPlaceList reaches this combo as Children(0) of moreSave, so it must stay the first
        ' child added.
        Dim PlaceCmb As New SensePanelComboItem("cmbPlace")
        PlaceCmb.LabelText = "Dive Sites:"
        moreSave.Children.Add(PlaceCmb)
        ' Save Button
        Dim btnSave As New SensePanelButtonItem("btnSave")
        btnSave.Text = "Save"
        AddHandler btnSave.OnClick, AddressOf ButtonClick
        moreSave.Children.Add(btnSave)
        senseListCtrl.AddItem(moreSave)

        senseListCtrl.EndUpdate()

        ' Enable SIP
        SIP.Enable(senseListCtrl.Handle)
    End Sub

    ''' <summary>
    ''' Runs two queries, each replacing LogDB.DBTable, so each result is read fully before the next
    ''' query. The first fills cmbPlace with names keyed by ID for updating; the second fills
    ''' cmbPlaceDest only with sites that have coordinates, each carrying a Position value. Both
    ''' combos are cleared first so a reload after a save does not duplicate entries.
    ''' </summary>
    Private Sub LoadPlaceList()

        If LogDB.IsOpen Then
            Dim CmbPlace As SensePanelComboItem = senseListCtrl("moreSave").Children(0)
            CmbPlace.Items.Clear()
            LogDB.LoadData("SELECT ID, Place FROM Place ORDER BY Place", "Place")
            For Each DbRow As DataRow In LogDB.DBTable.Rows
                CmbPlace.Items.Add(New SensePanelComboItem.Item(Converter.Format.ToNormalString(DbRow("Place")), DbRow("ID")))
            Next

            Dim CmbPlaceDest As SensePanelComboItem = senseListCtrl("cmbPlaceDest")
            CmbPlaceDest.Items.Clear()
            ' Coordinates are stored as text in the format DoubleToWG84 produces; rows with empty
            ' Lat or Lon are skipped because they cannot become a Position.
            LogDB.LoadData("SELECT Place, Lat, Lon FROM Place WHERE Lat <> '' and Lon <> '' ORDER BY Place", "Place")
            For Each DbRow As DataRow In LogDB.DBTable.Rows
                ' These locals shadow the form's Lat and Lon fields; the last fix is not changed
                ' here.
                Dim Lat As New GeoFramework.Latitude(Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(DbRow("Lat"))))
                Dim Lon As New GeoFramework.Longitude(Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(DbRow("Lon"))))
                CmbPlaceDest.Items.Add(New SensePanelComboItem.Item(Converter.Format.ToNormalString(DbRow("Place")), New GeoFramework.Position(Lat, Lon)))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Restores the speed and distance units saved by frmMain_Closing and checks the matching menu
    ''' item.
    ''' </summary>
    Private Sub LoadSettings()
        ' Load Settings
        ' GetValue returns Nothing while the key itself does not exist yet (first start).
        Dim Value As String = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Alrevo40", "UnitSpeed", "Knots"), "Knots")
        ' The stored text must be one of the eSpeedUnit names; case is ignored, so "knots" parses
        ' as Knots.
        SpeedUnit = System.Enum.Parse(GetType(eSpeedUnit), Value, True)
        ' Only the matching item is checked here; the other items keep their designer state.
        Select Case SpeedUnit
            Case eSpeedUnit.Knots
                mnuKn.Checked = True
            Case eSpeedUnit.Kmh
                mnuKmh.Checked = True
            Case eSpeedUnit.Ms
                mnuMs.Checked = True
            Case eSpeedUnit.Mph
                mnuMph.Checked = True
            Case eSpeedUnit.Fts
                mnuFts.Checked = True
        End Select

        ' With no stored value the default "0" gives metric, which checks mnuDistMetric.
        DistImperial = Converter.Format.ToBoolean(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Alrevo40", "UnitDist", "0"))
        If DistImperial Then
            mnuDistImperial.Checked = True
        Else
            mnuDistMetric.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the last fix into the Place table, either as a new row or into the site chosen in
    ''' cmbPlace. The query by ID decides which: ID -1 makes "SELECT * FROM Place WHERE ID = -1",
    ''' which returns no row, so a new row is built with the next ID from GetNextAutoInc; a selected
    ''' ID that matches one row is changed in place.
    ''' </summary>
    Private Sub SavePlace(ByVal AddNew As Boolean)
        If LogDB.IsOpen = False Then Exit Sub

        Dim DbRow As DataRow
        Dim ID As Integer
        If AddNew Then
            ID = -1 ' -1 means new ID
        Else
            ' The selected value is the ID that LoadPlaceList stored with each site name.
            ID = CType(CType(senseListCtrl("cmbPlace"), SensePanelComboItem).SelectedValue, Integer)
        End If

        Dim strSqlQuery As String = "SELECT * FROM Place WHERE ID = " & ID.ToString()
        ' A failed read has shown its error and left DBTable from an earlier query.
        If Not LogDB.LoadData(strSqlQuery, "Place") Then Exit Sub
        ' Exactly one row means an existing site; any other count falls through to building a new
        ' row.
        If LogDB.DBTable.Rows.Count = 1 Then 'Update
            DbRow = LogDB.DBTable.Rows.Item(0)
        Else 'Add
            DbRow = LogDB.DBTable.NewRow
            DbRow("ID") = LogDB.GetNextAutoInc("ID", "Place")
        End If

        ' Lat and Lon come from the form fields, so this saves the position of the most recent fix
        ' and not a new reading.
        DbRow("Lat") = Converter.Geo.DoubleToWG84(Lat, Converter.Geo.eCoordinateType.Latitude)
        DbRow("Lon") = Converter.Geo.DoubleToWG84(Lon, Converter.Geo.eCoordinateType.Longitude)
        ' A UTC time without a zone suffix, formatted so that text order matches time order.
        DbRow("Updated") = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss")

        ' Name, rating, comments and UUID are set only for new rows; updating a site changes just
        ' its coordinates and Updated time.
        If AddNew Then
            DbRow("Place") = CType(senseListCtrl("txtPlace"), SensePanelTextboxItem).Text
            DbRow("Rating") = CType(senseListCtrl("cmbRating"), SensePanelComboItem).SelectedValue
            DbRow("Comments") = CType(CType(senseListCtrl("moreComments"), SensePanelMoreItem).Children(0), SensePanelTextboxItem).Text
            ' A fresh GUID in hyphenated form, upper-cased, identifies the new site.
            DbRow("UUID") = Guid.NewGuid.ToString("D").ToUpper
            LogDB.DBTable.Rows.Add(DbRow)
        End If

        ' The table must be written back before LoadPlaceList, because LoadPlaceList replaces
        ' LogDB.DBTable with fresh queries.
        ' A failed write has shown its error; the page stays open with what was entered.
        If Not LogDB.UpdateData(LogDB.DBDataSet, "Place", LogDB.DBDataAdapterSqlite) Then Exit Sub
        ' Returns from the save page to the main list, then reloads both combos so the new or
        ' moved site shows as a choice and destination.
        senseListCtrl.ShowParent()
        LoadPlaceList()

    End Sub

    ''' <summary>
    ''' One handler serves every button and branches on the button's Name. Start cycles through its
    ''' own caption, Start to Pause to Resume to Pause, and the caption decides the GPS call; Stop
    ''' resets it to Start. clsGPS_NoDeviceFound also calls this with the Stop button as sender.
    ''' </summary>
    Private Sub ButtonClick(ByVal sender As Object)
        Dim btn As SensePanelButtonItem = sender
        Select Case btn.Name
            Case "btnStart"
                Select Case btn.Text
                    Case "Start"
                        btn.Text = "Pause"
                        CType(senseListCtrl("btnStop"), SensePanelButtonItem).Enabled = True
                        clsGPS.StartTracking()
                    Case "Pause"
                        btn.Text = "Resume"
                        clsGPS.PauseTracking()
                        StatusChanged("Paused...")
                    Case "Resume"
                        btn.Text = "Pause"
                        clsGPS.ResumeTracking()
                End Select
            Case "btnStop"
                clsGPS.StopTracking()
                CType(senseListCtrl("btnStop"), SensePanelButtonItem).Enabled = False
                CType(senseListCtrl("btnStart"), SensePanelButtonItem).Text = "Start"
                StatusChanged(DefaultStatusText)
            Case "btnSaveNew"
                ' A new site needs a name; the save page stays open so the user can type one.
                If CType(senseListCtrl("txtPlace"), SensePanelTextboxItem).Text = "" Then
                    ShowMessageBox("Please enter a dive site name.")
                    Exit Sub
                End If
                SavePlace(True)
            Case "btnSave"
                ' Blocks the update while the combo's selected text is empty, so SavePlace always
                ' has a site to read an ID from.
                If CType(senseListCtrl("cmbPlace"), SensePanelComboItem).SelectedText = "" Then
                    ShowMessageBox("Please select a dive site.")
                    Exit Sub
                End If
                SavePlace(False)
        End Select
    End Sub

    ''' <summary>
    ''' Opens the last stored fix; before any fix arrives that is 0, 0.
    ''' </summary>
    Private Sub mnuGoogle_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Converter.Geo.ShowInGoogleMaps(Lat, Lon) = False Then
            ShowMessageBox("Could not launch Google Maps app, make sure it is installed.")
        End If
    End Sub

    ''' <summary>
    ''' The same menu item means Back while a child page is shown, as set by the OnShowItemChildren
    ''' and OnHideItemChildren handlers.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        If mnuExit.Text.Equals("Exit") Then
            ' Close raises Closing, which saves settings and closes the logbook before the
            ' application exits.
            Close()
            Application.Exit()
        Else
            senseListCtrl.ShowParent()
        End If
    End Sub

    ''' <summary>
    ''' Unchecks every item under the same parent, so the speed items must sit alone in their
    ''' submenu. The unit is chosen by exact caption text; a caption not listed moves the check mark
    ''' but leaves SpeedUnit unchanged. The new unit applies from the next speed event.
    ''' </summary>
    Private Sub mnuUnitSpeed_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mnuSelected As MenuItem = sender
        For Each mnuItem As MenuItem In mnuSelected.Parent.MenuItems
            mnuItem.Checked = False
        Next
        mnuSelected.Checked = True

        Select Case mnuSelected.Text
            Case "Knots"
                SpeedUnit = eSpeedUnit.Knots
            Case "km/h"
                SpeedUnit = eSpeedUnit.Kmh
            Case "m/s"
                SpeedUnit = eSpeedUnit.Ms
            Case "mph"
                SpeedUnit = eSpeedUnit.Mph
            Case "ft/s"
                SpeedUnit = eSpeedUnit.Fts
        End Select

    End Sub

    ''' <summary>
    ''' Works like mnuUnitSpeed_Click; the change applies from the next position or altitude event.
    ''' </summary>
    Private Sub mnuUnitDist_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mnuSelected As MenuItem = sender
        For Each mnuItem As MenuItem In mnuSelected.Parent.MenuItems
            mnuItem.Checked = False
        Next
        mnuSelected.Checked = True

        Select Case mnuSelected.Text
            Case "Metric"
                DistImperial = False
            Case "Imperial"
                DistImperial = True
        End Select

    End Sub

    ''' <summary>
    ''' When raised off the UI thread, Invoke runs PositionReceived on the UI thread and blocks the
    ''' caller until it returns; the other clsGPS_ handlers follow the same pattern.
    ''' </summary>
    Private Sub clsGPS_PositionReceived(ByVal Pos As GeoFramework.Position) Handles clsGPS.PositionReceived
        If InvokeRequired Then
            Dim d As New DelgPositionReceived(AddressOf PositionReceived)
            Invoke(d, New Object() {Pos})
        Else
            PositionReceived(Pos)
        End If
    End Sub

    ''' <summary>
    ''' Shows the fix as formatted latitude and longitude, keeps it in Lat and Lon for saving,
    ''' enables the save pages once a logbook is open, and, when a destination is chosen, shows the
    ''' distance to it in the current distance unit.
    ''' </summary>
    Private Sub PositionReceived(ByVal Pos As GeoFramework.Position)
        Dim lbl As SensePanelNavigation = senseListCtrl("lblNav")

        lbl.Latitude = Converter.Geo.DoubleToWG84(Pos.Latitude.DecimalDegrees, Converter.Geo.eCoordinateType.Latitude)
        lbl.Longitude = Converter.Geo.DoubleToWG84(Pos.Longitude.DecimalDegrees, Converter.Geo.eCoordinateType.Longitude)
        Lat = Pos.Latitude.DecimalDegrees
        Lon = Pos.Longitude.DecimalDegrees

        If LogDB.IsOpen Then
            CType(senseListCtrl("moreSaveNew"), SensePanelMoreItem).Enabled = True
            CType(senseListCtrl("moreSave"), SensePanelMoreItem).Enabled = True
        End If

        Dim CmbDest As SensePanelComboItem = senseListCtrl("cmbPlaceDest")
        Dim PosDest As GeoFramework.Position
        ' A destination is chosen once the index is 0 or more, and its value is the Position built
        ' in LoadPlaceList.
        If CmbDest.SelectedIndex > -1 Then
            PosDest = CmbDest.SelectedValue
            If DistImperial Then
                ' The distance is measured from clsGPS.GPSReader.Position, not from the Pos
                ' argument; "0.00 U" gives two decimals followed by the unit symbol.
                lbl.Distance = (clsGPS.GPSReader.Position.DistanceTo(PosDest)).ToImperialUnitType().ToString("0.00 U")
            Else
                lbl.Distance = (clsGPS.GPSReader.Position.DistanceTo(PosDest)).ToMetricUnitType.ToString("0.00 U")
            End If

        End If


        StatusChanged("Position received")
    End Sub

    Private Sub clsGPS_AltitudeReceived(ByVal Altitude As GeoFramework.Distance) Handles clsGPS.AltitudeReceived
        If InvokeRequired Then
            Dim d As New DelgAltitudeReceived(AddressOf AltitudeReceived)
            Invoke(d, New Object() {Altitude})
        Else
            AltitudeReceived(Altitude)
        End If
    End Sub

    ''' <summary>
    ''' Shows altitude in the unit family set by DistImperial, with two decimals and the unit
    ''' symbol.
    ''' </summary>
    Private Sub AltitudeReceived(ByVal Altitude As GeoFramework.Distance)
        Dim lbl As SensePanelNavigation = senseListCtrl("lblNav")

        If DistImperial Then
            lbl.Altitude = (Altitude.ToImperialUnitType().ToString("0.00 U"))
        Else
            lbl.Altitude = (Altitude.ToMetricUnitType.ToString("0.00 U"))
        End If
    End Sub

    Private Sub clsGPS_SpeedReceived(ByVal Vel As GeoFramework.Speed) Handles clsGPS.SpeedReceived
        If InvokeRequired Then
            Dim d As New DelgSpeedReceived(AddressOf SpeedReceived)
            Invoke(d, New Object() {Vel})
        Else
            SpeedReceived(Vel)
        End If
    End Sub

    ''' <summary>
    ''' Shows speed in the chosen unit, with knots also covering any value not listed, and then the
    ''' travel time and arrival time to the chosen destination at this speed.
    ''' </summary>
    Private Sub SpeedReceived(ByVal Vel As GeoFramework.Speed)
        Dim lbl As SensePanelNavigation = senseListCtrl("lblNav")

        Select Case SpeedUnit
            Case eSpeedUnit.Kmh
                lbl.Speed = (Vel.ToKilometersPerHour().ToString("0.00 U"))
            Case eSpeedUnit.Ms
                lbl.Speed = (Vel.ToMetersPerSecond().ToString("0.00 U"))
            Case eSpeedUnit.Mph
                lbl.Speed = (Vel.ToStatuteMilesPerHour().ToString("0.00 U"))
            Case eSpeedUnit.Fts
                lbl.Speed = (Vel.ToFeetPerSecond().ToString("0.00 U"))
            Case Else
                lbl.Speed = (Vel.ToKnots().ToString("0.00 U"))
        End Select


        Dim CmbDest As SensePanelComboItem = senseListCtrl("cmbPlaceDest")
        Dim PosDest As GeoFramework.Position
        ' This test uses SelectedValue rather than the SelectedIndex test in PositionReceived;
        ' both are satisfied once a destination is chosen.
        If CmbDest.SelectedValue IsNot Nothing Then
            PosDest = CmbDest.SelectedValue
            Dim Time As TimeSpan = clsGPS.GPSReader.Position.TimeTo(PosDest, Vel)
            ' Under a day, 1 h 30 min shows as "01:30" with a short arrival time. At 30 hours,
            ' TotalDays 1.25 floors to 1, giving "1:06:00" and a full date and time, since arrival
            ' falls on another day.
            If Time.TotalHours < 24 Then
                lbl.TimeTo = Time.Hours.ToString("00") & ":" & Time.Minutes.ToString("00")
                lbl.ETA = Now.Add(Time).ToShortTimeString
            Else
                lbl.TimeTo = CStr(Math.Floor(Time.TotalDays)) & ":" & Time.Hours.ToString("00") & ":" & Time.Minutes.ToString("00")
                lbl.ETA = Now.Add(Time).ToString
            End If
        End If

    End Sub

    Private Sub clsGPS_BearingReceived(ByVal Bearing As GeoFramework.Azimuth) Handles clsGPS.BearingReceived
        If InvokeRequired Then
            Dim d As New DelgBearingReceived(AddressOf BearingReceived)
            Invoke(d, New Object() {Bearing})
        Else
            BearingReceived(Bearing)
        End If
    End Sub

    Private Sub BearingReceived(ByVal Bearing As GeoFramework.Azimuth)
        Dim lbl As SensePanelNavigation = senseListCtrl("lblNav")

        ' Rounded to one decimal, so 123.456 degrees shows as "123.5°".
        lbl.Direction = Math.Round(Bearing.DecimalDegrees, 1).ToString("0.0") & "°"
    End Sub

    Private Sub clsGPS_StatusChanged(ByVal Message As String) Handles clsGPS.StatusChanged
        If InvokeRequired Then
            Dim d As New DelgStatusChanged(AddressOf StatusChanged)
            Invoke(d, New String() {Message})
        Else
            StatusChanged(Message)
        End If
    End Sub

    Private Sub StatusChanged(ByVal Message As String)
        CType(senseListCtrl("lblNav"), SensePanelNavigation).Status = Message
    End Sub

    ''' <summary>
    ''' Queues ButtonClick with the Stop button, which stops tracking, disables Stop and resets
    ''' Start; BeginInvoke posts it to the UI thread without waiting. The status reset and the
    ''' message then run on the UI thread as in the other handlers.
    ''' </summary>
    Private Sub clsGPS_NoDeviceFound() Handles clsGPS.NoDeviceFound
        BeginInvoke(New Action(Of Object)(AddressOf ButtonClick), New Object() {senseListCtrl("btnStop")})
        If InvokeRequired Then
            Dim ds As New DelgStatusChanged(AddressOf StatusChanged)
            Dim dm As New DelgShowMessageBox(AddressOf ShowMessageBox)
            Invoke(ds, New String() {DefaultStatusText})
            Invoke(dm, New String() {"No GPS device found."})
        Else
            StatusChanged(DefaultStatusText)
            ShowMessageBox("No GPS device found.")
        End If
    End Sub

    ''' <summary>
    ''' Resets the status line and shows the GPS error text; tracking and button states are left as
    ''' they are.
    ''' </summary>
    Private Sub clsGPS_ErrorReceived(ByVal Message As String) Handles clsGPS.ErrorReceived
        If InvokeRequired Then
            Dim ds As New DelgStatusChanged(AddressOf StatusChanged)
            Dim dm As New DelgShowMessageBox(AddressOf ShowMessageBox)
            Invoke(ds, New String() {DefaultStatusText})
            Invoke(dm, New String() {Message})
        Else
            StatusChanged(DefaultStatusText)
            ShowMessageBox(Message)
        End If
    End Sub

    ''' <summary>
    ''' The message box uses the form caption as its title.
    ''' </summary>
    Private Sub ShowMessageBox(ByVal Message As String)
        SenseAPIs.SenseMessageBox.Show(Message, Me.Text, SenseMessageBoxButtons.OK)
    End Sub

    ''' <summary>
    ''' Each child page shown moves one level deeper, and any level below the top turns the exit
    ''' item into Back.
    ''' </summary>
    Private Sub senseListCtrl_OnShowItemChildren(ByVal Sender As StedySoft.SenseSDK.SenseListControl.ISenseListItem) Handles senseListCtrl.OnShowItemChildren
        ChildLevel = ChildLevel + 1
        mnuExit.Text = "Back"
    End Sub

    Private Sub senseListCtrl_OnHideItemChildren(ByVal Sender As StedySoft.SenseSDK.SenseListControl.ISenseListItem) Handles senseListCtrl.OnHideItemChildren
        ChildLevel = ChildLevel - 1
        ' Only a return to the top level restores "Exit"; hiding a nested page leaves "Back".
        If ChildLevel = -1 Then
            mnuExit.Text = "Exit"
        End If
    End Sub

#Region "SensePanelNavigation"

    ''' <summary>
    ''' A panel drawn by the form itself for the navigation readout. Each property setter stores its
    ''' text and calls Invalidate, so the next OnRender draws the new value; nothing is drawn from
    ''' GPS objects directly.
    ''' </summary>
    <CLSCompliant(False)> _
    Private Class SensePanelNavigation : Inherits SensePanelBase
        Public Property Latitude() As String
            Get
                Return m_Latitude
            End Get
            Set(ByVal value As String)
                m_Latitude = value
                Invalidate()
            End Set
        End Property
        Private m_Latitude As String
        Public Property Longitude() As String
            Get
                Return m_Longitude
            End Get
            Set(ByVal value As String)
                m_Longitude = value
                Invalidate()
            End Set
        End Property
        Private m_Longitude As String
        Public Property Altitude() As String
            Get
                Return m_Altitude
            End Get
            Set(ByVal value As String)
                m_Altitude = value
                Invalidate()
            End Set
        End Property
        Private m_Altitude As String
        Public Property Speed() As String
            Get
                Return m_Speed
            End Get
            Set(ByVal value As String)
                m_Speed = value
                Invalidate()
            End Set
        End Property
        Private m_Speed As String
        Public Property Direction() As String
            Get
                Return m_Direction
            End Get
            Set(ByVal value As String)
                m_Direction = value
                Invalidate()
            End Set
        End Property
        Private m_Direction As String
        Public Property Distance() As String
            Get
                Return m_Distance
            End Get
            Set(ByVal value As String)
                m_Distance = value
                Invalidate()
            End Set
        End Property
        Private m_Distance As String
        Public Property TimeTo() As String
            Get
                Return m_TimeTo
            End Get
            Set(ByVal value As String)
                m_TimeTo = value
                Invalidate()
            End Set
        End Property
        Private m_TimeTo As String
        Public Property ETA() As String
            Get
                Return m_ETA
            End Get
            Set(ByVal value As String)
                m_ETA = value
                Invalidate()
            End Set
        End Property
        Private m_ETA As String
        Public Property Status() As String
            Get
                Return m_Status
            End Get
            Set(ByVal value As String)
                m_Status = value
                Invalidate()
            End Set
        End Property
        Private m_Status As String

        Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The name given here is the key the form uses to find this panel in senseListCtrl.
        ''' </summary>
        Sub New(ByVal Name As String)
            MyBase.New()
            Me.Name = Name
        End Sub

        Public Overrides Sub Dispose()
            GC.SuppressFinalize(Me)
            MyBase.Dispose()
        End Sub

        ''' <summary>
        ''' These overrides pass straight through to SensePanelBase and change no behaviour.
        ''' </summary>
        Public Overrides Property ButtonAnimation() As Boolean
            Get
                Return MyBase.ButtonAnimation
            End Get
            Set(ByVal value As Boolean)
                MyBase.ButtonAnimation = value
            End Set
        End Property
        <CLSCompliant(False)> _
        Public Overrides Property Children() As System.Collections.Generic.List(Of StedySoft.SenseSDK.SenseListControl.ISenseListItem)
            Get
                Return MyBase.Children
            End Get
            Set(ByVal value As System.Collections.Generic.List(Of StedySoft.SenseSDK.SenseListControl.ISenseListItem))
                ' The panel has no children: assigning Nothing is ignored and any list throws
                ' NotImplementedException.
                If Not value Is Nothing Then
                    Throw New NotImplementedException
                End If
            End Set
        End Property
        Public Overrides Property ClientRectangle() As System.Drawing.Rectangle
            Get
                Return MyBase.ClientRectangle
            End Get
            Set(ByVal value As System.Drawing.Rectangle)
                MyBase.ClientRectangle = value
            End Set
        End Property
        Public Overrides Property Height() As Integer
            Get
                Return MyBase.Height
            End Get
            Set(ByVal value As Integer)
                MyBase.Height = value
            End Set
        End Property
        Public Overrides Property Index() As Integer
            Get
                Return MyBase.Index
            End Get
            Set(ByVal value As Integer)
                MyBase.Index = value
            End Set
        End Property
        Public Overrides Property Width() As Integer
            Get
                Return MyBase.Width
            End Get
            Set(ByVal value As Integer)
                MyBase.Width = value
            End Set
        End Property

        ''' <summary>
        ''' Draws latitude, altitude, speed and travel time in the left half and longitude, course,
        ''' distance and ETA in the right half, each inset by pad, then the status centred along the
        ''' bottom. For a 240 by 90 client area, each half is 112 wide and 74 high, the right half
        ''' starting 128 from the left edge; the status box is inset 5 on every side.
        ''' </summary>
        Public Overrides Sub OnRender(ByVal g As System.Drawing.Graphics)
            MyBase.OnRender(g)
            Dim pad As Integer = 8
            Dim font As System.Drawing.Font = SenseAPIs.SenseFont.Control.DefaultFont
            Dim fontLabel As System.Drawing.Font = SenseAPIs.SenseFont.Control.LabelFont
            Dim leftRect As Rectangle = New Rectangle(ClientRectangle.X + pad, ClientRectangle.Y + pad, (ClientRectangle.Width / 2) - pad, ClientRectangle.Height - (2 * pad))
            Dim rightRect As Rectangle = New Rectangle(ClientRectangle.X + pad + (ClientRectangle.Width / 2), ClientRectangle.Y + pad, (ClientRectangle.Width / 2) - pad, ClientRectangle.Height - (2 * pad))
            Dim bottomRect As Rectangle = ClientRectangle
            Dim br As New System.Drawing.SolidBrush(Color.Black)
            Dim sf As New StringFormat
            Dim strLeft As String = "Lat: " & m_Latitude & vbNewLine & "Alt: " & m_Altitude & vbNewLine & "Speed: " & m_Speed & vbNewLine & "Time: " & m_TimeTo
            Dim strRight As String = "Lon: " & m_Longitude & vbNewLine & "Course: " & m_Direction & vbNewLine & "Dist: " & m_Distance & vbNewLine & "ETA: " & m_ETA

            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Far
            bottomRect.Inflate(-5, -5)

            g.DrawString(strLeft, font, br, leftRect)
            g.DrawString(strRight, font, br, rightRect)
            g.DrawString(m_Status, fontLabel, br, bottomRect, sf)
            font.Dispose()
            fontLabel.Dispose()
            br.Dispose()
        End Sub

    End Class

#End Region

End Class
