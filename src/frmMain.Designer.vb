<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        clsGPS.GPSReader.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private mainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents senseListCtrl As StedySoft.SenseSDK.SenseListControl
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMenu As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUnitSpeed As System.Windows.Forms.MenuItem
    Friend WithEvents mnuKn As System.Windows.Forms.MenuItem
    Friend WithEvents mnuKmh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMph As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFts As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUnitDist As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDistMetric As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDistImperial As System.Windows.Forms.MenuItem
    Friend WithEvents mnuGoogle As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mnuMenu = New System.Windows.Forms.MenuItem
        Me.mnuUnitSpeed = New System.Windows.Forms.MenuItem
        Me.mnuKn = New System.Windows.Forms.MenuItem
        Me.mnuKmh = New System.Windows.Forms.MenuItem
        Me.mnuMs = New System.Windows.Forms.MenuItem
        Me.mnuMph = New System.Windows.Forms.MenuItem
        Me.mnuFts = New System.Windows.Forms.MenuItem
        Me.mnuUnitDist = New System.Windows.Forms.MenuItem
        Me.mnuDistMetric = New System.Windows.Forms.MenuItem
        Me.mnuDistImperial = New System.Windows.Forms.MenuItem
        Me.mnuGoogle = New System.Windows.Forms.MenuItem
        Me.senseListCtrl = New StedySoft.SenseSDK.SenseListControl
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.mnuExit)
        Me.mainMenu1.MenuItems.Add(Me.mnuMenu)
        '
        'mnuExit
        '
        Me.mnuExit.Text = "Exit"
        '
        'mnuMenu
        '
        Me.mnuMenu.MenuItems.Add(Me.mnuUnitSpeed)
        Me.mnuMenu.MenuItems.Add(Me.mnuUnitDist)
        Me.mnuMenu.MenuItems.Add(Me.mnuGoogle)
        Me.mnuMenu.Text = "Menu"
        '
        'mnuUnitSpeed
        '
        Me.mnuUnitSpeed.MenuItems.Add(Me.mnuKn)
        Me.mnuUnitSpeed.MenuItems.Add(Me.mnuKmh)
        Me.mnuUnitSpeed.MenuItems.Add(Me.mnuMs)
        Me.mnuUnitSpeed.MenuItems.Add(Me.mnuMph)
        Me.mnuUnitSpeed.MenuItems.Add(Me.mnuFts)
        Me.mnuUnitSpeed.Text = "Speed Unit"
        '
        'mnuKn
        '
        Me.mnuKn.Text = "Knots"
        '
        'mnuKmh
        '
        Me.mnuKmh.Text = "km/h"
        '
        'mnuMs
        '
        Me.mnuMs.Text = "m/s"
        '
        'mnuMph
        '
        Me.mnuMph.Text = "mph"
        '
        'mnuFts
        '
        Me.mnuFts.Text = "ft/s"
        '
        'mnuUnitDist
        '
        Me.mnuUnitDist.MenuItems.Add(Me.mnuDistMetric)
        Me.mnuUnitDist.MenuItems.Add(Me.mnuDistImperial)
        Me.mnuUnitDist.Text = "Distance Unit"
        '
        'mnuDistMetric
        '
        Me.mnuDistMetric.Text = "Metric"
        '
        'mnuDistImperial
        '
        Me.mnuDistImperial.Text = "Imperial"
        '
        'mnuGoogle
        '
        Me.mnuGoogle.Text = "Show in Google Maps"
        '
        'senseListCtrl
        '
        Me.senseListCtrl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.senseListCtrl.IsSecondaryScrollType = False
        Me.senseListCtrl.Location = New System.Drawing.Point(0, 0)
        Me.senseListCtrl.MinimumMovement = 15
        Me.senseListCtrl.Name = "senseListCtrl"
        Me.senseListCtrl.ShowScrollIndicator = True
        Me.senseListCtrl.Size = New System.Drawing.Size(240, 268)
        Me.senseListCtrl.Springback = 0.35!
        Me.senseListCtrl.TabIndex = 1
        Me.senseListCtrl.ThreadSleep = 100
        Me.senseListCtrl.TopIndex = 0
        Me.senseListCtrl.Velocity = 0.9!
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.senseListCtrl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmMain"
        Me.Text = "Diving Log GPS"
        Me.ResumeLayout(False)

    End Sub

End Class
