Imports System.Text.RegularExpressions

''' <summary>The logbook: opened at start, dive sites added and updated, and DBConn's own calls.</summary>
Public Class LogbookTests

    ''' <summary>
    ''' NewLogbook numbers these rows 1 to 4 in this order; Wreck has empty coordinates and Cave
    ''' none, so only Reef and Blue Hole can be destinations.
    ''' </summary>
    Private Shared ReadOnly Sites()() As String = {
        New String() {"Reef", "27°40'0""N", "34°10'0""E"},
        New String() {"Blue Hole", "27°34'12""N", "34°20'24""E"},
        New String() {"Wreck", "", ""},
        New String() {"Cave", Nothing, Nothing}}

    Private Shared Function Names(ByVal Combo As StedySoft.SenseSDK.SensePanelComboItem) As String()
        Return Combo.Items.Cast(Of Object).Select(Function(i) i.ToString()).ToArray()
    End Function

    ''' <summary>The main window with the logbook open and a fix at 27°30'N 34°15'E.</summary>
    Private Shared Function FormWithFix(ByVal Logbook As String) As frmMain
        ' 2730.000,N and 03415.000,E are 27°30'0"N and 34°15'0"E, the values that the save tests
        ' expect in the rows.
        Dim form As frmMain = OpenMainForm(Logbook, WriteFile("site.nmea", Fix(0, "2730.000,N", "03415.000,E")))
        ' The save items stay disabled until the first fix.
        Click(form, "Add new site")
        ' Exit still reads Exit, so the disabled item opened no page.
        Assert.Equal("Exit", form.mnuExit.Text)
        Click(form, "Start")
        Pump(Function() Button(form, "Update site").Enabled)
        Return form
    End Function

    <Fact>
    Public Sub OpeningListsEverySiteAndTheDestinationsWithCoordinates()
        Using form As frmMain = OpenMainForm(NewLogbook(Sites))
            ' The site list holds every row sorted by name, and the destination list keeps only
            ' sites with coordinates.
            Assert.Equal({"Blue Hole", "Cave", "Reef", "Wreck"}, Names(Combo(form, "cmbPlace")))
            Assert.Equal({"Blue Hole", "Reef"}, Names(Combo(form, "cmbPlaceDest")))
            ' The destination combo, Start, Stop and both save items show.
            Assert.Equal(5, form.senseListCtrl.Controls.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingLogbookStaysClosedAndItsItemsHidden()
        Using form As frmMain = OpenMainForm(Path.Combine(TempDir, "missing.db"))
            Assert.Equal({"Start", "Stop"}, form.senseListCtrl.Controls.Cast(Of Control).Select(Function(c) c.Text).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AddNewSiteWritesARowAndListsIt()
        Dim logbook As String = NewLogbook(Sites)
        Using form As frmMain = FormWithFix(logbook)
            Click(form, "Add new site")
            ' The page's first control holds the text box, looked up again once Comments opens its
            ' own page.
            form.senseListCtrl.Controls(0).Controls.OfType(Of TextBox).Single().Text = "Shark Point"
            Combo(form, "cmbRating").SelectedIndex = 4
            Click(form, "Comments")
            form.senseListCtrl.Controls(0).Controls.OfType(Of TextBox).Single().Text = "Strong current"
            ' Exit, reading Back here, returns from the comments page to the site page with what
            ' was typed kept.
            form.mnuExit.PerformClick()
            ' While another program holds the logbook, the save shows the error and the page
            ' keeps what was entered.
            Using holder As New System.Data.SQLite.SQLiteConnection("Data Source=" & logbook & ";")
                holder.Open()
                ' BEGIN EXCLUSIVE on a second connection holds the lock until ROLLBACK, so the
                ' window's insert fails meanwhile.
                Dim lock As New System.Data.SQLite.SQLiteCommand("BEGIN EXCLUSIVE", holder)
                lock.ExecuteNonQuery()
                ' The message ends with the SQLite error text, so only its end is compared.
                Assert.EndsWith("database is locked", MessageOf(Sub() Click(form, "Save")))
                lock.CommandText = "ROLLBACK"
                lock.ExecuteNonQuery()
            End Using
            Assert.Equal("Back", form.mnuExit.Text)
            Click(form, "Save")

            ' The new row gets ID 5, after the four seeded rows, and comes fifth in ID order.
            Dim row As DataRow = Rows(logbook).Rows(4)
            Assert.Equal({"5", "Shark Point", "27°30'0""N", "34°15'0""E", "4", "Strong current"},
                         {row("ID"), row("Place"), row("Lat"), row("Lon"), row("Rating"), row("Comments")}.Select(Function(v) v.ToString()).ToArray())
            ' Updated is stored as zone-less text in UTC, so it is compared with UtcNow.
            Dim updated As DateTime = DateTime.ParseExact(row("Updated"), "yyyy-MM-ddTHH:mm:ss", Nothing)
            Assert.InRange(updated, DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow)
            Assert.Matches("^[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12}$", row("UUID").ToString())
            Assert.Equal("Exit", form.mnuExit.Text)
            Assert.Contains("Shark Point", Names(Combo(form, "cmbPlace")))
            Assert.Contains("Shark Point", Names(Combo(form, "cmbPlaceDest")))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateSiteMovesOnlyThePickedSite()
        Dim logbook As String = NewLogbook(Sites)
        Dim before As DataTable = Rows(logbook)
        Using form As frmMain = FormWithFix(logbook)
            Click(form, "Update site")
            ' Index 3 of the name-sorted list is Wreck, which is row 2 in ID order.
            Combo(form, "cmbPlace").SelectedIndex = 3 ' Wreck
            Click(form, "Save")
        End Using
        Dim after As DataTable = Rows(logbook)
        For i As Integer = 0 To 3
            Dim row As Integer = i
            ' Every column of every row is compared, so Rating and Comments must keep their seeded
            ' values, and other sites must not change at all.
            Dim changed As String() = before.Columns.Cast(Of DataColumn).Where(Function(c) Not Equals(before.Rows(row)(c.ColumnName), after.Rows(row)(c.ColumnName))).Select(Function(c) c.ColumnName).ToArray()
            Assert.Equal(If(row = 2, {"Lat", "Lon", "Updated"}, New String() {}), changed)
        Next
        Assert.Equal("27°30'0""N", after.Rows(2)("Lat"))
        Assert.Equal("34°15'0""E", after.Rows(2)("Lon"))
    End Sub

    <Fact>
    Public Sub SavingWithoutANameOrAPickShowsAMessageAndWritesNothing()
        Dim logbook As String = NewLogbook(Sites)
        Using form As frmMain = FormWithFix(logbook)
            Click(form, "Add new site")
            Assert.Equal("Please enter a dive site name.", MessageOf(Sub() Click(form, "Save")))
            form.mnuExit.PerformClick()
            Click(form, "Update site")
            Assert.Equal("Please select a dive site.", MessageOf(Sub() Click(form, "Save")))
        End Using
        ' Neither attempt wrote: the count is unchanged and Updated is still NULL in every row.
        Assert.Equal(4, Rows(logbook).Rows.Count)
        Assert.True(Rows(logbook).Rows.Cast(Of DataRow).All(Function(r) IsDBNull(r("Updated"))))
    End Sub

    <Fact>
    Public Sub DBConnCallsAsACallerUsesThem()
        Dim db As New DBConn With {.DBFile = Path.Combine(TempDir, "dbconn.db")}
        ' NewDB creates the file without opening it.
        db.NewDB()
        Assert.True(System.IO.File.Exists(db.DBFile))
        Assert.False(db.IsOpen)
        Assert.True(db.OpenDB())
        Assert.True(db.IsOpen)
        ' The schema script affects no rows, so SQLQuery returns 0.
        Assert.Equal(0, db.SQLQuery(System.IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logbook.sql"))))
        Assert.Equal(1L, db.GetNextAutoInc("ID", "Place"))
        Assert.Equal(1, db.SQLQuery("INSERT INTO Place (ID, Place) VALUES (41, 'Reef')"))
        ' A failing statement makes SQLQuery return -1.
        Assert.Equal(-1, db.SQLQuery("INSERT INTO Nowhere VALUES (1)"))
        ' The next value is the largest ID plus one, 42, not the row count plus one.
        Assert.Equal(42L, db.GetNextAutoInc("ID", "Place"))
        Assert.Equal("Reef", db.SQLScalar("SELECT Place FROM Place WHERE ID = 41"))
        Assert.True(db.LoadData("SELECT * FROM Place", "Place"))
        Assert.Equal(1, db.DBTable.Rows.Count)
        Assert.Equal(1, db.DBDataView.Count)
        Assert.Contains("Place", db.GetTableNames().Rows.Cast(Of DataRow).Select(Function(r) r("TABLE_NAME").ToString()))
        Assert.Equal({"ID", "Place", "Lat", "Lon", "Updated", "Rating", "Comments", "UUID"},
                     db.GetColumnNames("Place").DefaultView.Cast(Of DataRowView).Select(Function(r) r("COLUMN_NAME").ToString()).ToArray())
        ' LoadData reports a bad query in a message box and returns False; the box's last line
        ' holds the SQLite error.
        Assert.Equal("no such table: Nowhere", MessageOf(Sub() Assert.False(db.LoadData("SELECT * FROM Nowhere", "Nowhere"))).Split(ChrW(10)).Last().Trim())
        db.CloseDB()
        Assert.False(db.IsOpen)
    End Sub

End Class
