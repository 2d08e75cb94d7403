Imports System.ComponentModel

Namespace Visibility_Portal_RG
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.StationNumberLabel = New System.Windows.Forms.Label()
        Me.StationNumberValueLabel = New System.Windows.Forms.Label()
        Me.CoreStatusLabel = New System.Windows.Forms.Label()
        Me.ReaderStatusLabel = New System.Windows.Forms.Label()
        Me.RfidLogo = New NorthernApex.NorthernApexRFIDLogo225x133()
        Me.CartGrid = New System.Windows.Forms.DataGridView()
        Me.BarcodeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TimestampColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.QuantityColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GoodTagsLabel = New System.Windows.Forms.Label()
        Me.PalletCountLabel = New System.Windows.Forms.Label()
        Me.MainContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.OptionsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.MenuButton = New System.Windows.Forms.Button()
        Me.MainTabs = New DevExpress.XtraTab.XtraTabControl()
        Me.ContactingCoreTab = New DevExpress.XtraTab.XtraTabPage()
        Me.LoadingPanel = New DevExpress.XtraWaitForm.ProgressPanel()
        Me.ScanTab = New DevExpress.XtraTab.XtraTabPage()
        Me.StopScanButton = New System.Windows.Forms.Button()
        Me.ErrorTab = New DevExpress.XtraTab.XtraTabPage()
        Me.ClockUpdateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ClockTimeLabel = New System.Windows.Forms.Label()
        Me.ClearCountTimer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.CartGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainContextMenu.SuspendLayout()
        CType(Me.MainTabs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainTabs.SuspendLayout()
        Me.ContactingCoreTab.SuspendLayout()
        Me.ScanTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'StationNumberLabel
        '
        Me.StationNumberLabel.AutoSize = True
        Me.StationNumberLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StationNumberLabel.Location = New System.Drawing.Point(243, 70)
        Me.StationNumberLabel.Name = "StationNumberLabel"
        Me.StationNumberLabel.Size = New System.Drawing.Size(92, 25)
        Me.StationNumberLabel.TabIndex = 2
        Me.StationNumberLabel.Text = "Station:"
        '
        'StationNumberValueLabel
        '
        Me.StationNumberValueLabel.AutoSize = True
        Me.StationNumberValueLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StationNumberValueLabel.Location = New System.Drawing.Point(341, 70)
        Me.StationNumberValueLabel.Name = "StationNumberValueLabel"
        Me.StationNumberValueLabel.Size = New System.Drawing.Size(0, 25)
        Me.StationNumberValueLabel.TabIndex = 4
        Me.StationNumberValueLabel.Text = ""
        '
        'CoreStatusLabel
        '
        Me.CoreStatusLabel.BackColor = System.Drawing.Color.Silver
        Me.CoreStatusLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CoreStatusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CoreStatusLabel.Location = New System.Drawing.Point(243, 105)
        Me.CoreStatusLabel.Name = "CoreStatusLabel"
        Me.CoreStatusLabel.Size = New System.Drawing.Size(380, 40)
        Me.CoreStatusLabel.TabIndex = 5
        Me.CoreStatusLabel.Text = "CORE"
        Me.CoreStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ReaderStatusLabel
        '
        Me.ReaderStatusLabel.BackColor = System.Drawing.Color.Silver
        Me.ReaderStatusLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReaderStatusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ReaderStatusLabel.Location = New System.Drawing.Point(632, 105)
        Me.ReaderStatusLabel.Name = "ReaderStatusLabel"
        Me.ReaderStatusLabel.Size = New System.Drawing.Size(380, 40)
        Me.ReaderStatusLabel.TabIndex = 6
        Me.ReaderStatusLabel.Text = "READER"
        Me.ReaderStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RfidLogo
        '
        Me.RfidLogo.Location = New System.Drawing.Point(12, 12)
        Me.RfidLogo.Name = "RfidLogo"
        Me.RfidLogo.Size = New System.Drawing.Size(225, 133)
        Me.RfidLogo.TabIndex = 8
        Me.RfidLogo.TabStop = False
        '
        'CartGrid
        '
        Me.CartGrid.AllowUserToAddRows = False
        Me.CartGrid.AllowUserToDeleteRows = False
        Me.CartGrid.AllowUserToResizeRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.CartGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.CartGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.CartGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.BarcodeColumn, Me.TimestampColumn, Me.QuantityColumn})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.CartGrid.DefaultCellStyle = DataGridViewCellStyle2
        Me.CartGrid.Location = New System.Drawing.Point(3, 3)
        Me.CartGrid.Name = "CartGrid"
        Me.CartGrid.ReadOnly = True
        Me.CartGrid.RowHeadersVisible = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.DarkBlue
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.White
        Me.CartGrid.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.CartGrid.RowTemplate.Height = 40
        Me.CartGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.CartGrid.Size = New System.Drawing.Size(988, 420)
        Me.CartGrid.TabIndex = 0
        '
        'BarcodeColumn
        '
        Me.BarcodeColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.BarcodeColumn.HeaderText = "Barcode"
        Me.BarcodeColumn.Name = "BarcodeColumn"
        Me.BarcodeColumn.ReadOnly = True
        Me.BarcodeColumn.Width = 400
        '
        'TimestampColumn
        '
        Me.TimestampColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.TimestampColumn.HeaderText = "Timestamp"
        Me.TimestampColumn.Name = "TimestampColumn"
        Me.TimestampColumn.ReadOnly = True
        '
        'QuantityColumn
        '
        Me.QuantityColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.QuantityColumn.HeaderText = "Quantity"
        Me.QuantityColumn.Name = "QuantityColumn"
        Me.QuantityColumn.ReadOnly = True
        Me.QuantityColumn.Width = 150
        '
        'GoodTagsLabel
        '
        Me.GoodTagsLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.GoodTagsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GoodTagsLabel.Location = New System.Drawing.Point(3, 429)
        Me.GoodTagsLabel.Name = "GoodTagsLabel"
        Me.GoodTagsLabel.Size = New System.Drawing.Size(200, 75)
        Me.GoodTagsLabel.TabIndex = 3
        Me.GoodTagsLabel.Text = "0"
        Me.GoodTagsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PalletCountLabel
        '
        Me.PalletCountLabel.AutoSize = True
        Me.PalletCountLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PalletCountLabel.Location = New System.Drawing.Point(209, 455)
        Me.PalletCountLabel.Name = "PalletCountLabel"
        Me.PalletCountLabel.Size = New System.Drawing.Size(68, 25)
        Me.PalletCountLabel.TabIndex = 4
        Me.PalletCountLabel.Text = "Count"
        '
        'MainContextMenu
        '
        Me.MainContextMenu.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OptionsMenuItem, Me.MenuSeparator, Me.ExitMenuItem})
        Me.MainContextMenu.Name = "MainContextMenu"
        Me.MainContextMenu.Size = New System.Drawing.Size(160, 70)
        '
        'OptionsMenuItem
        '
        Me.OptionsMenuItem.Name = "OptionsMenuItem"
        Me.OptionsMenuItem.Size = New System.Drawing.Size(159, 30)
        Me.OptionsMenuItem.Text = "Options"
        '
        'MenuSeparator
        '
        Me.MenuSeparator.Name = "MenuSeparator"
        Me.MenuSeparator.Size = New System.Drawing.Size(156, 6)
        '
        'ExitMenuItem
        '
        Me.ExitMenuItem.Name = "ExitMenuItem"
        Me.ExitMenuItem.Size = New System.Drawing.Size(159, 30)
        Me.ExitMenuItem.Text = "Exit"
        '
        'TitleLabel
        '
        Me.TitleLabel.AutoSize = False
        Me.TitleLabel.Font = New System.Drawing.Font("Arial", 27.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLabel.ForeColor = System.Drawing.Color.Navy
        Me.TitleLabel.Location = New System.Drawing.Point(243, 12)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(769, 46)
        Me.TitleLabel.TabIndex = 3
        Me.TitleLabel.Text = "Visibility Portal"
        Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MenuButton
        '
        Me.MenuButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MenuButton.BackColor = System.Drawing.Color.Gainsboro
        Me.MenuButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MenuButton.Image = CType(resources.GetObject("MenuButton.Image"), System.Drawing.Image)
        Me.MenuButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.MenuButton.Location = New System.Drawing.Point(12, 692)
        Me.MenuButton.Name = "MenuButton"
        Me.MenuButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.MenuButton.Size = New System.Drawing.Size(150, 64)
        Me.MenuButton.TabIndex = 9
        Me.MenuButton.Text = "Menu"
        Me.MenuButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.MenuButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.MenuButton.UseVisualStyleBackColor = False
        '
        'MainTabs
        '
        Me.MainTabs.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.MainTabs.Location = New System.Drawing.Point(12, 151)
        Me.MainTabs.Name = "MainTabs"
        Me.MainTabs.PaintStyleName = "Flat"
        Me.MainTabs.SelectedTabPage = Me.ContactingCoreTab
        Me.MainTabs.Size = New System.Drawing.Size(1000, 535)
        Me.MainTabs.TabIndex = 1
        Me.MainTabs.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.ContactingCoreTab, Me.ScanTab, Me.ErrorTab})
        '
        'ContactingCoreTab
        '
        Me.ContactingCoreTab.Appearance.PageClient.BackColor = System.Drawing.SystemColors.Control
        Me.ContactingCoreTab.Appearance.PageClient.Options.UseBackColor = True
        Me.ContactingCoreTab.Controls.Add(Me.LoadingPanel)
        Me.ContactingCoreTab.Name = "ContactingCoreTab"
        Me.ContactingCoreTab.Size = New System.Drawing.Size(994, 507)
        Me.ContactingCoreTab.Text = "Contacting Core"
        '
        'LoadingPanel
        '
        Me.LoadingPanel.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.LoadingPanel.Appearance.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LoadingPanel.Appearance.Options.UseBackColor = True
        Me.LoadingPanel.Appearance.Options.UseFont = True
        Me.LoadingPanel.AppearanceCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LoadingPanel.AppearanceCaption.Options.UseFont = True
        Me.LoadingPanel.AppearanceDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LoadingPanel.AppearanceDescription.Options.UseFont = True
        Me.LoadingPanel.Caption = "Please Wait"
        Me.LoadingPanel.CaptionToDescriptionDistance = 5
        Me.LoadingPanel.Location = New System.Drawing.Point(322, 200)
        Me.LoadingPanel.LookAndFeel.SkinName = "Office 2010 Blue"
        Me.LoadingPanel.LookAndFeel.UseDefaultLookAndFeel = False
        Me.LoadingPanel.Name = "LoadingPanel"
        Me.LoadingPanel.Size = New System.Drawing.Size(350, 80)
        Me.LoadingPanel.TabIndex = 0
        Me.LoadingPanel.Text = "Contacting core..."
        Me.LoadingPanel.Visible = True
        '
        'ScanTab
        '
        Me.ScanTab.Controls.Add(Me.PalletCountLabel)
        Me.ScanTab.Controls.Add(Me.CartGrid)
        Me.ScanTab.Controls.Add(Me.StopScanButton)
        Me.ScanTab.Controls.Add(Me.GoodTagsLabel)
        Me.ScanTab.Name = "ScanTab"
        Me.ScanTab.Size = New System.Drawing.Size(994, 507)
        Me.ScanTab.Text = "Scan"
        '
        'StopScanButton
        '
        Me.StopScanButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StopScanButton.Image = My.Resources.StopScan
        Me.StopScanButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.StopScanButton.Location = New System.Drawing.Point(801, 429)
        Me.StopScanButton.Name = "StopScanButton"
        Me.StopScanButton.Size = New System.Drawing.Size(190, 75)
        Me.StopScanButton.TabIndex = 2
        Me.StopScanButton.Text = "Stop Scan"
        Me.StopScanButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.StopScanButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.StopScanButton.UseVisualStyleBackColor = True
        Me.StopScanButton.Visible = False
        '
        'ErrorTab
        '
        Me.ErrorTab.Name = "ErrorTab"
        Me.ErrorTab.Size = New System.Drawing.Size(994, 507)
        Me.ErrorTab.Text = "Error"
        '
        'ClockUpdateTimer
        '
        Me.ClockUpdateTimer.Interval = 1000
        '
        'ClockTimeLabel
        '
        Me.ClockTimeLabel.AutoSize = False
        Me.ClockTimeLabel.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ClockTimeLabel.ForeColor = System.Drawing.Color.Black
        Me.ClockTimeLabel.Location = New System.Drawing.Point(862, 70)
        Me.ClockTimeLabel.Name = "ClockTimeLabel"
        Me.ClockTimeLabel.Size = New System.Drawing.Size(150, 25)
        Me.ClockTimeLabel.TabIndex = 0
        Me.ClockTimeLabel.Text = "00:00:00"
        Me.ClockTimeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1024, 768)
        Me.Controls.Add(Me.ClockTimeLabel)
        Me.Controls.Add(Me.MainTabs)
        Me.Controls.Add(Me.StationNumberLabel)
        Me.Controls.Add(Me.TitleLabel)
        Me.Controls.Add(Me.StationNumberValueLabel)
        Me.Controls.Add(Me.CoreStatusLabel)
        Me.Controls.Add(Me.ReaderStatusLabel)
        Me.Controls.Add(Me.RfidLogo)
        Me.Controls.Add(Me.MenuButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Visibility Portal"
        CType(Me.CartGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainContextMenu.ResumeLayout(False)
        CType(Me.MainTabs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainTabs.ResumeLayout(False)
        Me.ContactingCoreTab.ResumeLayout(False)
        Me.ScanTab.ResumeLayout(False)
        Me.ScanTab.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RfidLogo As NorthernApex.NorthernApexRFIDLogo225x133
    Friend WithEvents StationNumberLabel As System.Windows.Forms.Label
    Friend WithEvents StationNumberValueLabel As System.Windows.Forms.Label
    Friend WithEvents MenuButton As System.Windows.Forms.Button
    Friend WithEvents MainContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents OptionsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ReaderStatusLabel As System.Windows.Forms.Label
    Friend WithEvents GoodTagsLabel As System.Windows.Forms.Label
    Friend WithEvents PalletCountLabel As System.Windows.Forms.Label
    Friend WithEvents CoreStatusLabel As System.Windows.Forms.Label
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents MainTabs As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents ContactingCoreTab As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents ScanTab As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents ErrorTab As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents LoadingPanel As DevExpress.XtraWaitForm.ProgressPanel
    Friend WithEvents StopScanButton As System.Windows.Forms.Button
    Friend WithEvents CartGrid As System.Windows.Forms.DataGridView
    Friend WithEvents BarcodeColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TimestampColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents QuantityColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ClockUpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents ClockTimeLabel As System.Windows.Forms.Label
    Friend WithEvents ClearCountTimer As System.Windows.Forms.Timer

End Class
End Namespace
