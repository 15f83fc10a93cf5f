''' <summary>The main window: start, units, Exit and Back.</summary>
Public Class MainFormTests

    <Fact>
    Public Sub StartShowsTheNavigationPanelTheButtonsAndTheMenu()
        ' No logbook path is given, so no logbook is open.
        Using form As frmMain = OpenMainForm()
            Assert.Equal("Click on Start to get the position", Nav(form).Status)
            Assert.True(Button(form, "Start").Enabled)
            Assert.False(Button(form, "Stop").Enabled)
            ' With no logbook the destination combo and both save items stay hidden.
            Assert.Equal({"Start", "Stop"}, form.senseListCtrl.Controls.OfType(Of Button).Select(Function(b) b.Text).ToArray())
            Assert.Equal(2, form.senseListCtrl.Controls.Count)
            Assert.Equal({"Exit", "Menu"}, form.Menu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray())
            Assert.Equal({"Knots", "km/h", "m/s", "mph", "ft/s"}, form.mnuUnitSpeed.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray())
            Assert.Equal({"Metric", "Imperial"}, form.mnuUnitDist.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray())
            ' Knots and Metric are the checked units when the settings are cleared.
            Assert.True(form.mnuKn.Checked)
            Assert.True(form.mnuDistMetric.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub AUnitIsCheckedAloneSavedAtCloseAndCheckedAtTheNextStart()
        ' No Using block here, since Close is what writes the units to the registry.
        Dim form As frmMain = OpenMainForm()
        form.mnuMph.PerformClick()
        form.mnuDistImperial.PerformClick()
        ' Checking mph clears the other speed units, so each menu keeps exactly one check.
        Assert.Equal({False, False, False, True, False}, form.mnuUnitSpeed.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Checked).ToArray())
        Assert.Equal({False, True}, form.mnuUnitDist.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Checked).ToArray())
        form.Close()
        ' Speed is stored as the unit's name and distance as 1 for Imperial.
        Assert.Equal("Mph", Registry.GetValue(Key, "UnitSpeed", ""))
        Assert.Equal("1", Registry.GetValue(Key, "UnitDist", ""))

        ' KeepSettings leaves the registry in place, so the new window checks the saved units.
        Using again As frmMain = OpenMainForm(KeepSettings:=True)
            Assert.Equal({False, False, False, True, False}, again.mnuUnitSpeed.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Checked).ToArray())
            Assert.Equal({False, True}, again.mnuUnitDist.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Checked).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ExitReadsBackInAChildLevelAndClosesTheWindowAtTheTop()
        ' No Using block: the last Exit disposes the window.
        Dim form As frmMain = OpenMainForm(NewLogbook(), WriteFile("exit.nmea", Fix(0, "2700.000,N", "03400.000,E")))
        Click(form, "Start")
        Pump(Function() Button(form, "Add new site").Enabled)
        Click(form, "Add new site")
        Assert.Equal("Back", form.mnuExit.Text)
        Click(form, "Comments")
        ' From the comments page Back returns to the site page, where Save shows.
        form.mnuExit.PerformClick()
        Assert.Equal("Back", form.mnuExit.Text)
        Assert.NotNull(Button(form, "Save"))
        ' A second Back reaches the top level, where reading still runs and the Start button reads
        ' Pause.
        form.mnuExit.PerformClick()
        Assert.Equal("Exit", form.mnuExit.Text)
        Assert.NotNull(Button(form, "Pause"))
        ' At the top level Exit closes the window and saves the units, here the default Knots.
        form.mnuExit.PerformClick()
        Assert.True(form.IsDisposed)
        Assert.Equal("Knots", Registry.GetValue(Key, "UnitSpeed", ""))
    End Sub

End Class
