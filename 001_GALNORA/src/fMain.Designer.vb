<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fMain))
        Me.fMainMenuStrip = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.EsciToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModificaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VisualizzaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GuidaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.InformazioniSuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.panelMain = New System.Windows.Forms.Panel()
        Me.gbGALNORAController = New System.Windows.Forms.GroupBox()
        Me.btnServerDevices = New System.Windows.Forms.Button()
        Me.btnUDPState = New System.Windows.Forms.Button()
        Me.btnUDP = New System.Windows.Forms.Button()
        Me.btnTCPState = New System.Windows.Forms.Button()
        Me.btnTCP = New System.Windows.Forms.Button()
        Me.btnServerState = New System.Windows.Forms.Button()
        Me.btnServer = New System.Windows.Forms.Button()
        Me.gbWebService = New System.Windows.Forms.GroupBox()
        Me.cmbDeviceWS = New System.Windows.Forms.ComboBox()
        Me.lblDeviceWS = New System.Windows.Forms.Label()
        Me.lblEsitoWS = New System.Windows.Forms.Label()
        Me.txtEsitoWS = New System.Windows.Forms.TextBox()
        Me.txtBarcode = New System.Windows.Forms.TextBox()
        Me.btnVerify = New System.Windows.Forms.Button()
        Me.lblBarcode = New System.Windows.Forms.Label()
        Me.btnValidate = New System.Windows.Forms.Button()
        Me.gbPowerScan = New System.Windows.Forms.GroupBox()
        Me.btnResetPWS = New System.Windows.Forms.Button()
        Me.lblEsitoPWS = New System.Windows.Forms.Label()
        Me.txtEsitoPWS = New System.Windows.Forms.TextBox()
        Me.btnCheckPWS = New System.Windows.Forms.Button()
        Me.cmbDevicePWS = New System.Windows.Forms.ComboBox()
        Me.lblDevicePWS = New System.Windows.Forms.Label()
        Me.gbRenrevo = New System.Windows.Forms.GroupBox()
        Me.lblEsitoRENREVO = New System.Windows.Forms.Label()
        Me.txtEsitoRENREVO = New System.Windows.Forms.TextBox()
        Me.btnCommandRENREVO = New System.Windows.Forms.Button()
        Me.lblCommandRENREVO = New System.Windows.Forms.Label()
        Me.cmbCommandRENREVO = New System.Windows.Forms.ComboBox()
        Me.cmbDeviceRENREVO = New System.Windows.Forms.ComboBox()
        Me.lblDeviceRENREVO = New System.Windows.Forms.Label()
        Me.gbTcpIp = New System.Windows.Forms.GroupBox()
        Me.lbDialog = New System.Windows.Forms.ListBox()
        Me.lblIp = New System.Windows.Forms.Label()
        Me.txtIp = New System.Windows.Forms.TextBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.btnConnection = New System.Windows.Forms.Button()
        Me.gbServiceController = New System.Windows.Forms.GroupBox()
        Me.nudCustomCommand = New System.Windows.Forms.NumericUpDown()
        Me.lblCustomCommand = New System.Windows.Forms.Label()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.btnCustomCommand = New System.Windows.Forms.Button()
        Me.btnContinue = New System.Windows.Forms.Button()
        Me.btnPause = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnStatus = New System.Windows.Forms.Button()
        Me.fMainStatusStrip = New System.Windows.Forms.StatusStrip()
        Me.fMainTimer = New System.Windows.Forms.Timer(Me.components)
        Me.GALNORAServiceController = New System.ServiceProcess.ServiceController()
        Me.fMainMenuStrip.SuspendLayout()
        Me.panelMain.SuspendLayout()
        Me.gbGALNORAController.SuspendLayout()
        Me.gbWebService.SuspendLayout()
        Me.gbPowerScan.SuspendLayout()
        Me.gbRenrevo.SuspendLayout()
        Me.gbTcpIp.SuspendLayout()
        Me.gbServiceController.SuspendLayout()
        CType(Me.nudCustomCommand, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fMainMenuStrip
        '
        Me.fMainMenuStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.fMainMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ModificaToolStripMenuItem, Me.VisualizzaToolStripMenuItem, Me.ToolStripMenuItem1})
        Me.fMainMenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.fMainMenuStrip.Name = "fMainMenuStrip"
        Me.fMainMenuStrip.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.fMainMenuStrip.Size = New System.Drawing.Size(907, 24)
        Me.fMainMenuStrip.TabIndex = 0
        Me.fMainMenuStrip.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator2, Me.EsciToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(91, 6)
        '
        'EsciToolStripMenuItem
        '
        Me.EsciToolStripMenuItem.Name = "EsciToolStripMenuItem"
        Me.EsciToolStripMenuItem.Size = New System.Drawing.Size(94, 22)
        Me.EsciToolStripMenuItem.Text = "Esci"
        '
        'ModificaToolStripMenuItem
        '
        Me.ModificaToolStripMenuItem.Name = "ModificaToolStripMenuItem"
        Me.ModificaToolStripMenuItem.Size = New System.Drawing.Size(66, 20)
        Me.ModificaToolStripMenuItem.Text = "Modifica"
        Me.ModificaToolStripMenuItem.Visible = False
        '
        'VisualizzaToolStripMenuItem
        '
        Me.VisualizzaToolStripMenuItem.Name = "VisualizzaToolStripMenuItem"
        Me.VisualizzaToolStripMenuItem.Size = New System.Drawing.Size(69, 20)
        Me.VisualizzaToolStripMenuItem.Text = "Visualizza"
        Me.VisualizzaToolStripMenuItem.Visible = False
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GuidaToolStripMenuItem, Me.ToolStripSeparator1, Me.InformazioniSuToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(24, 20)
        Me.ToolStripMenuItem1.Text = "?"
        '
        'GuidaToolStripMenuItem
        '
        Me.GuidaToolStripMenuItem.Name = "GuidaToolStripMenuItem"
        Me.GuidaToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.GuidaToolStripMenuItem.Text = "Guida"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(165, 6)
        '
        'InformazioniSuToolStripMenuItem
        '
        Me.InformazioniSuToolStripMenuItem.Name = "InformazioniSuToolStripMenuItem"
        Me.InformazioniSuToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        Me.InformazioniSuToolStripMenuItem.Text = "Informazioni su ..."
        '
        'panelMain
        '
        Me.panelMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.panelMain.Controls.Add(Me.gbGALNORAController)
        Me.panelMain.Controls.Add(Me.gbWebService)
        Me.panelMain.Controls.Add(Me.gbPowerScan)
        Me.panelMain.Controls.Add(Me.gbRenrevo)
        Me.panelMain.Controls.Add(Me.gbTcpIp)
        Me.panelMain.Controls.Add(Me.gbServiceController)
        Me.panelMain.Location = New System.Drawing.Point(12, 27)
        Me.panelMain.Name = "panelMain"
        Me.panelMain.Size = New System.Drawing.Size(883, 363)
        Me.panelMain.TabIndex = 1
        '
        'gbGALNORAController
        '
        Me.gbGALNORAController.Controls.Add(Me.btnServerDevices)
        Me.gbGALNORAController.Controls.Add(Me.btnUDPState)
        Me.gbGALNORAController.Controls.Add(Me.btnUDP)
        Me.gbGALNORAController.Controls.Add(Me.btnTCPState)
        Me.gbGALNORAController.Controls.Add(Me.btnTCP)
        Me.gbGALNORAController.Controls.Add(Me.btnServerState)
        Me.gbGALNORAController.Controls.Add(Me.btnServer)
        Me.gbGALNORAController.Location = New System.Drawing.Point(3, 2)
        Me.gbGALNORAController.Margin = New System.Windows.Forms.Padding(2)
        Me.gbGALNORAController.Name = "gbGALNORAController"
        Me.gbGALNORAController.Padding = New System.Windows.Forms.Padding(2)
        Me.gbGALNORAController.Size = New System.Drawing.Size(875, 62)
        Me.gbGALNORAController.TabIndex = 0
        Me.gbGALNORAController.TabStop = False
        Me.gbGALNORAController.Text = "GALNORA Controller"
        '
        'btnServerDevices
        '
        Me.btnServerDevices.Location = New System.Drawing.Point(751, 18)
        Me.btnServerDevices.Name = "btnServerDevices"
        Me.btnServerDevices.Size = New System.Drawing.Size(119, 39)
        Me.btnServerDevices.TabIndex = 6
        Me.btnServerDevices.Text = "Connetti ai dispositivi server"
        Me.btnServerDevices.UseVisualStyleBackColor = True
        '
        'btnUDPState
        '
        Me.btnUDPState.Location = New System.Drawing.Point(626, 18)
        Me.btnUDPState.Name = "btnUDPState"
        Me.btnUDPState.Size = New System.Drawing.Size(119, 39)
        Me.btnUDPState.TabIndex = 5
        Me.btnUDPState.Text = "Stato connessioni UDP"
        Me.btnUDPState.UseVisualStyleBackColor = True
        '
        'btnUDP
        '
        Me.btnUDP.Location = New System.Drawing.Point(502, 18)
        Me.btnUDP.Name = "btnUDP"
        Me.btnUDP.Size = New System.Drawing.Size(119, 39)
        Me.btnUDP.TabIndex = 4
        Me.btnUDP.Text = "Accetta connessioni UDP"
        Me.btnUDP.UseVisualStyleBackColor = True
        '
        'btnTCPState
        '
        Me.btnTCPState.Location = New System.Drawing.Point(378, 18)
        Me.btnTCPState.Name = "btnTCPState"
        Me.btnTCPState.Size = New System.Drawing.Size(119, 39)
        Me.btnTCPState.TabIndex = 3
        Me.btnTCPState.Text = "Stato connessioni TCP"
        Me.btnTCPState.UseVisualStyleBackColor = True
        '
        'btnTCP
        '
        Me.btnTCP.Location = New System.Drawing.Point(254, 18)
        Me.btnTCP.Name = "btnTCP"
        Me.btnTCP.Size = New System.Drawing.Size(119, 39)
        Me.btnTCP.TabIndex = 2
        Me.btnTCP.Text = "Accetta connessioni TCP"
        Me.btnTCP.UseVisualStyleBackColor = True
        '
        'btnServerState
        '
        Me.btnServerState.Location = New System.Drawing.Point(129, 18)
        Me.btnServerState.Name = "btnServerState"
        Me.btnServerState.Size = New System.Drawing.Size(119, 39)
        Me.btnServerState.TabIndex = 1
        Me.btnServerState.Text = "Stato Server"
        Me.btnServerState.UseVisualStyleBackColor = True
        '
        'btnServer
        '
        Me.btnServer.Location = New System.Drawing.Point(5, 18)
        Me.btnServer.Name = "btnServer"
        Me.btnServer.Size = New System.Drawing.Size(119, 39)
        Me.btnServer.TabIndex = 0
        Me.btnServer.Text = "Avvia Server"
        Me.btnServer.UseVisualStyleBackColor = True
        '
        'gbWebService
        '
        Me.gbWebService.Controls.Add(Me.cmbDeviceWS)
        Me.gbWebService.Controls.Add(Me.lblDeviceWS)
        Me.gbWebService.Controls.Add(Me.lblEsitoWS)
        Me.gbWebService.Controls.Add(Me.txtEsitoWS)
        Me.gbWebService.Controls.Add(Me.txtBarcode)
        Me.gbWebService.Controls.Add(Me.btnVerify)
        Me.gbWebService.Controls.Add(Me.lblBarcode)
        Me.gbWebService.Controls.Add(Me.btnValidate)
        Me.gbWebService.Location = New System.Drawing.Point(450, 69)
        Me.gbWebService.Name = "gbWebService"
        Me.gbWebService.Size = New System.Drawing.Size(427, 103)
        Me.gbWebService.TabIndex = 3
        Me.gbWebService.TabStop = False
        Me.gbWebService.Text = "Web Service"
        '
        'cmbDeviceWS
        '
        Me.cmbDeviceWS.FormattingEnabled = True
        Me.cmbDeviceWS.Location = New System.Drawing.Point(85, 21)
        Me.cmbDeviceWS.Name = "cmbDeviceWS"
        Me.cmbDeviceWS.Size = New System.Drawing.Size(258, 21)
        Me.cmbDeviceWS.TabIndex = 1
        '
        'lblDeviceWS
        '
        Me.lblDeviceWS.AutoSize = True
        Me.lblDeviceWS.Location = New System.Drawing.Point(5, 23)
        Me.lblDeviceWS.Name = "lblDeviceWS"
        Me.lblDeviceWS.Size = New System.Drawing.Size(58, 13)
        Me.lblDeviceWS.TabIndex = 0
        Me.lblDeviceWS.Text = "Dispositivo"
        '
        'lblEsitoWS
        '
        Me.lblEsitoWS.AutoSize = True
        Me.lblEsitoWS.Location = New System.Drawing.Point(5, 82)
        Me.lblEsitoWS.Name = "lblEsitoWS"
        Me.lblEsitoWS.Size = New System.Drawing.Size(30, 13)
        Me.lblEsitoWS.TabIndex = 6
        Me.lblEsitoWS.Text = "Esito"
        '
        'txtEsitoWS
        '
        Me.txtEsitoWS.Location = New System.Drawing.Point(85, 80)
        Me.txtEsitoWS.Name = "txtEsitoWS"
        Me.txtEsitoWS.ReadOnly = True
        Me.txtEsitoWS.Size = New System.Drawing.Size(258, 20)
        Me.txtEsitoWS.TabIndex = 7
        Me.txtEsitoWS.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtBarcode
        '
        Me.txtBarcode.Location = New System.Drawing.Point(85, 51)
        Me.txtBarcode.Name = "txtBarcode"
        Me.txtBarcode.Size = New System.Drawing.Size(258, 20)
        Me.txtBarcode.TabIndex = 3
        Me.txtBarcode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnVerify
        '
        Me.btnVerify.Location = New System.Drawing.Point(347, 19)
        Me.btnVerify.Name = "btnVerify"
        Me.btnVerify.Size = New System.Drawing.Size(75, 37)
        Me.btnVerify.TabIndex = 4
        Me.btnVerify.Text = "Controlla"
        Me.btnVerify.UseVisualStyleBackColor = True
        '
        'lblBarcode
        '
        Me.lblBarcode.AutoSize = True
        Me.lblBarcode.Location = New System.Drawing.Point(5, 53)
        Me.lblBarcode.Name = "lblBarcode"
        Me.lblBarcode.Size = New System.Drawing.Size(47, 13)
        Me.lblBarcode.TabIndex = 2
        Me.lblBarcode.Text = "Barcode"
        '
        'btnValidate
        '
        Me.btnValidate.Location = New System.Drawing.Point(347, 62)
        Me.btnValidate.Name = "btnValidate"
        Me.btnValidate.Size = New System.Drawing.Size(75, 38)
        Me.btnValidate.TabIndex = 5
        Me.btnValidate.Text = "Controlla e Convalida"
        Me.btnValidate.UseVisualStyleBackColor = True
        '
        'gbPowerScan
        '
        Me.gbPowerScan.Controls.Add(Me.btnResetPWS)
        Me.gbPowerScan.Controls.Add(Me.lblEsitoPWS)
        Me.gbPowerScan.Controls.Add(Me.txtEsitoPWS)
        Me.gbPowerScan.Controls.Add(Me.btnCheckPWS)
        Me.gbPowerScan.Controls.Add(Me.cmbDevicePWS)
        Me.gbPowerScan.Controls.Add(Me.lblDevicePWS)
        Me.gbPowerScan.Location = New System.Drawing.Point(450, 284)
        Me.gbPowerScan.Name = "gbPowerScan"
        Me.gbPowerScan.Size = New System.Drawing.Size(427, 71)
        Me.gbPowerScan.TabIndex = 5
        Me.gbPowerScan.TabStop = False
        Me.gbPowerScan.Text = "PowerScan"
        '
        'btnResetPWS
        '
        Me.btnResetPWS.Enabled = False
        Me.btnResetPWS.Location = New System.Drawing.Point(347, 45)
        Me.btnResetPWS.Name = "btnResetPWS"
        Me.btnResetPWS.Size = New System.Drawing.Size(75, 23)
        Me.btnResetPWS.TabIndex = 13
        Me.btnResetPWS.Text = "Riavvia"
        Me.btnResetPWS.UseVisualStyleBackColor = True
        '
        'lblEsitoPWS
        '
        Me.lblEsitoPWS.AutoSize = True
        Me.lblEsitoPWS.Location = New System.Drawing.Point(5, 50)
        Me.lblEsitoPWS.Name = "lblEsitoPWS"
        Me.lblEsitoPWS.Size = New System.Drawing.Size(30, 13)
        Me.lblEsitoPWS.TabIndex = 11
        Me.lblEsitoPWS.Text = "Esito"
        '
        'txtEsitoPWS
        '
        Me.txtEsitoPWS.Location = New System.Drawing.Point(85, 48)
        Me.txtEsitoPWS.Name = "txtEsitoPWS"
        Me.txtEsitoPWS.ReadOnly = True
        Me.txtEsitoPWS.Size = New System.Drawing.Size(258, 20)
        Me.txtEsitoPWS.TabIndex = 12
        Me.txtEsitoPWS.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnCheckPWS
        '
        Me.btnCheckPWS.Location = New System.Drawing.Point(347, 19)
        Me.btnCheckPWS.Name = "btnCheckPWS"
        Me.btnCheckPWS.Size = New System.Drawing.Size(75, 23)
        Me.btnCheckPWS.TabIndex = 2
        Me.btnCheckPWS.Text = "Check"
        Me.btnCheckPWS.UseVisualStyleBackColor = True
        '
        'cmbDevicePWS
        '
        Me.cmbDevicePWS.FormattingEnabled = True
        Me.cmbDevicePWS.Location = New System.Drawing.Point(85, 21)
        Me.cmbDevicePWS.Name = "cmbDevicePWS"
        Me.cmbDevicePWS.Size = New System.Drawing.Size(258, 21)
        Me.cmbDevicePWS.TabIndex = 1
        '
        'lblDevicePWS
        '
        Me.lblDevicePWS.AutoSize = True
        Me.lblDevicePWS.Location = New System.Drawing.Point(5, 23)
        Me.lblDevicePWS.Name = "lblDevicePWS"
        Me.lblDevicePWS.Size = New System.Drawing.Size(58, 13)
        Me.lblDevicePWS.TabIndex = 0
        Me.lblDevicePWS.Text = "Dispositivo"
        '
        'gbRenrevo
        '
        Me.gbRenrevo.Controls.Add(Me.lblEsitoRENREVO)
        Me.gbRenrevo.Controls.Add(Me.txtEsitoRENREVO)
        Me.gbRenrevo.Controls.Add(Me.btnCommandRENREVO)
        Me.gbRenrevo.Controls.Add(Me.lblCommandRENREVO)
        Me.gbRenrevo.Controls.Add(Me.cmbCommandRENREVO)
        Me.gbRenrevo.Controls.Add(Me.cmbDeviceRENREVO)
        Me.gbRenrevo.Controls.Add(Me.lblDeviceRENREVO)
        Me.gbRenrevo.Location = New System.Drawing.Point(450, 179)
        Me.gbRenrevo.Name = "gbRenrevo"
        Me.gbRenrevo.Size = New System.Drawing.Size(427, 99)
        Me.gbRenrevo.TabIndex = 4
        Me.gbRenrevo.TabStop = False
        Me.gbRenrevo.Text = "RENREVO"
        '
        'lblEsitoRENREVO
        '
        Me.lblEsitoRENREVO.AutoSize = True
        Me.lblEsitoRENREVO.Location = New System.Drawing.Point(5, 77)
        Me.lblEsitoRENREVO.Name = "lblEsitoRENREVO"
        Me.lblEsitoRENREVO.Size = New System.Drawing.Size(30, 13)
        Me.lblEsitoRENREVO.TabIndex = 9
        Me.lblEsitoRENREVO.Text = "Esito"
        '
        'txtEsitoRENREVO
        '
        Me.txtEsitoRENREVO.Location = New System.Drawing.Point(85, 75)
        Me.txtEsitoRENREVO.Name = "txtEsitoRENREVO"
        Me.txtEsitoRENREVO.ReadOnly = True
        Me.txtEsitoRENREVO.Size = New System.Drawing.Size(338, 20)
        Me.txtEsitoRENREVO.TabIndex = 10
        Me.txtEsitoRENREVO.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnCommandRENREVO
        '
        Me.btnCommandRENREVO.Location = New System.Drawing.Point(347, 46)
        Me.btnCommandRENREVO.Name = "btnCommandRENREVO"
        Me.btnCommandRENREVO.Size = New System.Drawing.Size(75, 23)
        Me.btnCommandRENREVO.TabIndex = 8
        Me.btnCommandRENREVO.Text = "Invia"
        Me.btnCommandRENREVO.UseVisualStyleBackColor = True
        '
        'lblCommandRENREVO
        '
        Me.lblCommandRENREVO.AutoSize = True
        Me.lblCommandRENREVO.Location = New System.Drawing.Point(5, 51)
        Me.lblCommandRENREVO.Name = "lblCommandRENREVO"
        Me.lblCommandRENREVO.Size = New System.Drawing.Size(52, 13)
        Me.lblCommandRENREVO.TabIndex = 6
        Me.lblCommandRENREVO.Text = "Comando"
        '
        'cmbCommandRENREVO
        '
        Me.cmbCommandRENREVO.FormattingEnabled = True
        Me.cmbCommandRENREVO.Items.AddRange(New Object() {"Check", "Reset", "Apri", "Sblocca", "Acknowledge", "Test Accesso OK", "Test Accesso Netgato"})
        Me.cmbCommandRENREVO.Location = New System.Drawing.Point(85, 49)
        Me.cmbCommandRENREVO.Name = "cmbCommandRENREVO"
        Me.cmbCommandRENREVO.Size = New System.Drawing.Size(258, 21)
        Me.cmbCommandRENREVO.TabIndex = 7
        '
        'cmbDeviceRENREVO
        '
        Me.cmbDeviceRENREVO.FormattingEnabled = True
        Me.cmbDeviceRENREVO.Location = New System.Drawing.Point(85, 21)
        Me.cmbDeviceRENREVO.Name = "cmbDeviceRENREVO"
        Me.cmbDeviceRENREVO.Size = New System.Drawing.Size(338, 21)
        Me.cmbDeviceRENREVO.TabIndex = 1
        '
        'lblDeviceRENREVO
        '
        Me.lblDeviceRENREVO.AutoSize = True
        Me.lblDeviceRENREVO.Location = New System.Drawing.Point(5, 23)
        Me.lblDeviceRENREVO.Name = "lblDeviceRENREVO"
        Me.lblDeviceRENREVO.Size = New System.Drawing.Size(58, 13)
        Me.lblDeviceRENREVO.TabIndex = 0
        Me.lblDeviceRENREVO.Text = "Dispositivo"
        '
        'gbTcpIp
        '
        Me.gbTcpIp.Controls.Add(Me.lbDialog)
        Me.gbTcpIp.Controls.Add(Me.lblIp)
        Me.gbTcpIp.Controls.Add(Me.txtIp)
        Me.gbTcpIp.Controls.Add(Me.btnSend)
        Me.gbTcpIp.Controls.Add(Me.lblMessage)
        Me.gbTcpIp.Controls.Add(Me.txtMessage)
        Me.gbTcpIp.Controls.Add(Me.txtPort)
        Me.gbTcpIp.Controls.Add(Me.lblPort)
        Me.gbTcpIp.Controls.Add(Me.btnConnection)
        Me.gbTcpIp.Location = New System.Drawing.Point(3, 153)
        Me.gbTcpIp.Name = "gbTcpIp"
        Me.gbTcpIp.Size = New System.Drawing.Size(427, 203)
        Me.gbTcpIp.TabIndex = 2
        Me.gbTcpIp.TabStop = False
        Me.gbTcpIp.Text = "TCP/IP"
        '
        'lbDialog
        '
        Me.lbDialog.FormattingEnabled = True
        Me.lbDialog.IntegralHeight = False
        Me.lbDialog.Location = New System.Drawing.Point(5, 77)
        Me.lbDialog.Name = "lbDialog"
        Me.lbDialog.ScrollAlwaysVisible = True
        Me.lbDialog.Size = New System.Drawing.Size(418, 120)
        Me.lbDialog.TabIndex = 8
        '
        'lblIp
        '
        Me.lblIp.AutoSize = True
        Me.lblIp.Location = New System.Drawing.Point(5, 23)
        Me.lblIp.Name = "lblIp"
        Me.lblIp.Size = New System.Drawing.Size(58, 13)
        Me.lblIp.TabIndex = 0
        Me.lblIp.Text = "Indirizzo IP"
        '
        'txtIp
        '
        Me.txtIp.Location = New System.Drawing.Point(85, 21)
        Me.txtIp.Name = "txtIp"
        Me.txtIp.Size = New System.Drawing.Size(147, 20)
        Me.txtIp.TabIndex = 1
        Me.txtIp.Text = "127.0.0.1"
        Me.txtIp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(347, 48)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(75, 23)
        Me.btnSend.TabIndex = 7
        Me.btnSend.Text = "Invia"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.Location = New System.Drawing.Point(5, 53)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(50, 13)
        Me.lblMessage.TabIndex = 5
        Me.lblMessage.Text = "Message"
        '
        'txtMessage
        '
        Me.txtMessage.Location = New System.Drawing.Point(85, 51)
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(258, 20)
        Me.txtMessage.TabIndex = 6
        Me.txtMessage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(267, 21)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(76, 20)
        Me.txtPort.TabIndex = 3
        Me.txtPort.Text = "10025"
        Me.txtPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(237, 23)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(32, 13)
        Me.lblPort.TabIndex = 2
        Me.lblPort.Text = "Porta"
        '
        'btnConnection
        '
        Me.btnConnection.Location = New System.Drawing.Point(347, 19)
        Me.btnConnection.Name = "btnConnection"
        Me.btnConnection.Size = New System.Drawing.Size(75, 23)
        Me.btnConnection.TabIndex = 4
        Me.btnConnection.Text = "Connetti"
        Me.btnConnection.UseVisualStyleBackColor = True
        '
        'gbServiceController
        '
        Me.gbServiceController.Controls.Add(Me.nudCustomCommand)
        Me.gbServiceController.Controls.Add(Me.lblCustomCommand)
        Me.gbServiceController.Controls.Add(Me.txtStatus)
        Me.gbServiceController.Controls.Add(Me.btnCustomCommand)
        Me.gbServiceController.Controls.Add(Me.btnContinue)
        Me.gbServiceController.Controls.Add(Me.btnPause)
        Me.gbServiceController.Controls.Add(Me.btnStop)
        Me.gbServiceController.Controls.Add(Me.btnStart)
        Me.gbServiceController.Controls.Add(Me.btnStatus)
        Me.gbServiceController.Location = New System.Drawing.Point(3, 69)
        Me.gbServiceController.Name = "gbServiceController"
        Me.gbServiceController.Size = New System.Drawing.Size(427, 77)
        Me.gbServiceController.TabIndex = 1
        Me.gbServiceController.TabStop = False
        Me.gbServiceController.Text = "Service Controller"
        '
        'nudCustomCommand
        '
        Me.nudCustomCommand.Location = New System.Drawing.Point(102, 51)
        Me.nudCustomCommand.Margin = New System.Windows.Forms.Padding(2)
        Me.nudCustomCommand.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudCustomCommand.Minimum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudCustomCommand.Name = "nudCustomCommand"
        Me.nudCustomCommand.Size = New System.Drawing.Size(50, 20)
        Me.nudCustomCommand.TabIndex = 7
        Me.nudCustomCommand.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'lblCustomCommand
        '
        Me.lblCustomCommand.AutoSize = True
        Me.lblCustomCommand.Location = New System.Drawing.Point(5, 53)
        Me.lblCustomCommand.Name = "lblCustomCommand"
        Me.lblCustomCommand.Size = New System.Drawing.Size(91, 13)
        Me.lblCustomCommand.TabIndex = 6
        Me.lblCustomCommand.Text = "Custom command"
        '
        'txtStatus
        '
        Me.txtStatus.Location = New System.Drawing.Point(85, 21)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.Size = New System.Drawing.Size(147, 20)
        Me.txtStatus.TabIndex = 1
        Me.txtStatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnCustomCommand
        '
        Me.btnCustomCommand.Location = New System.Drawing.Point(157, 48)
        Me.btnCustomCommand.Name = "btnCustomCommand"
        Me.btnCustomCommand.Size = New System.Drawing.Size(75, 23)
        Me.btnCustomCommand.TabIndex = 8
        Me.btnCustomCommand.Text = "Invia"
        Me.btnCustomCommand.UseVisualStyleBackColor = True
        '
        'btnContinue
        '
        Me.btnContinue.Location = New System.Drawing.Point(347, 48)
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New System.Drawing.Size(75, 23)
        Me.btnContinue.TabIndex = 5
        Me.btnContinue.Text = "Riprendi"
        Me.btnContinue.UseVisualStyleBackColor = True
        '
        'btnPause
        '
        Me.btnPause.Location = New System.Drawing.Point(267, 48)
        Me.btnPause.Name = "btnPause"
        Me.btnPause.Size = New System.Drawing.Size(75, 23)
        Me.btnPause.TabIndex = 4
        Me.btnPause.Text = "Sospendi"
        Me.btnPause.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Location = New System.Drawing.Point(347, 19)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 3
        Me.btnStop.Text = "Arresta"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(267, 19)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 2
        Me.btnStart.Text = "Avvia"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStatus
        '
        Me.btnStatus.Location = New System.Drawing.Point(5, 19)
        Me.btnStatus.Name = "btnStatus"
        Me.btnStatus.Size = New System.Drawing.Size(75, 23)
        Me.btnStatus.TabIndex = 0
        Me.btnStatus.Text = "Stato"
        Me.btnStatus.UseVisualStyleBackColor = True
        '
        'fMainStatusStrip
        '
        Me.fMainStatusStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.fMainStatusStrip.Location = New System.Drawing.Point(0, 391)
        Me.fMainStatusStrip.Name = "fMainStatusStrip"
        Me.fMainStatusStrip.Size = New System.Drawing.Size(907, 22)
        Me.fMainStatusStrip.SizingGrip = False
        Me.fMainStatusStrip.TabIndex = 2
        Me.fMainStatusStrip.Text = "StatusStrip"
        '
        'fMainTimer
        '
        Me.fMainTimer.Interval = 1000
        '
        'fMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(907, 413)
        Me.Controls.Add(Me.fMainStatusStrip)
        Me.Controls.Add(Me.panelMain)
        Me.Controls.Add(Me.fMainMenuStrip)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.fMainMenuStrip
        Me.MaximizeBox = False
        Me.Name = "fMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GALNORA Controller"
        Me.fMainMenuStrip.ResumeLayout(False)
        Me.fMainMenuStrip.PerformLayout()
        Me.panelMain.ResumeLayout(False)
        Me.gbGALNORAController.ResumeLayout(False)
        Me.gbWebService.ResumeLayout(False)
        Me.gbWebService.PerformLayout()
        Me.gbPowerScan.ResumeLayout(False)
        Me.gbPowerScan.PerformLayout()
        Me.gbRenrevo.ResumeLayout(False)
        Me.gbRenrevo.PerformLayout()
        Me.gbTcpIp.ResumeLayout(False)
        Me.gbTcpIp.PerformLayout()
        Me.gbServiceController.ResumeLayout(False)
        Me.gbServiceController.PerformLayout()
        CType(Me.nudCustomCommand, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents fMainMenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents panelMain As System.Windows.Forms.Panel
    Friend WithEvents fMainStatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EsciToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModificaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VisualizzaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GuidaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents InformazioniSuToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents fMainTimer As System.Windows.Forms.Timer
    Friend WithEvents GALNORAServiceController As System.ServiceProcess.ServiceController
    Friend WithEvents gbServiceController As System.Windows.Forms.GroupBox
    Friend WithEvents btnCustomCommand As System.Windows.Forms.Button
    Friend WithEvents btnContinue As System.Windows.Forms.Button
    Friend WithEvents btnPause As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnStatus As System.Windows.Forms.Button
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents gbTcpIp As System.Windows.Forms.GroupBox
    Friend WithEvents btnConnection As System.Windows.Forms.Button
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtIp As System.Windows.Forms.TextBox
    Friend WithEvents lblIp As System.Windows.Forms.Label
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents lbDialog As System.Windows.Forms.ListBox
    Friend WithEvents gbPowerScan As System.Windows.Forms.GroupBox
    Friend WithEvents gbRenrevo As System.Windows.Forms.GroupBox
    Friend WithEvents gbWebService As System.Windows.Forms.GroupBox
    Friend WithEvents txtBarcode As System.Windows.Forms.TextBox
    Friend WithEvents lblBarcode As System.Windows.Forms.Label
    Friend WithEvents txtEsitoWS As System.Windows.Forms.TextBox
    Friend WithEvents btnValidate As System.Windows.Forms.Button
    Friend WithEvents btnVerify As System.Windows.Forms.Button
    Friend WithEvents lblEsitoWS As System.Windows.Forms.Label
    Friend WithEvents cmbDeviceRENREVO As System.Windows.Forms.ComboBox
    Friend WithEvents lblDeviceRENREVO As System.Windows.Forms.Label
    Friend WithEvents btnCommandRENREVO As System.Windows.Forms.Button
    Friend WithEvents cmbCommandRENREVO As System.Windows.Forms.ComboBox
    Friend WithEvents lblCommandRENREVO As System.Windows.Forms.Label
    Friend WithEvents cmbDeviceWS As System.Windows.Forms.ComboBox
    Friend WithEvents lblDeviceWS As System.Windows.Forms.Label
    Friend WithEvents btnCheckPWS As System.Windows.Forms.Button
    Friend WithEvents cmbDevicePWS As System.Windows.Forms.ComboBox
    Friend WithEvents lblDevicePWS As System.Windows.Forms.Label
    Friend WithEvents nudCustomCommand As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblCustomCommand As System.Windows.Forms.Label
    Friend WithEvents gbGALNORAController As System.Windows.Forms.GroupBox
    Friend WithEvents btnTCP As System.Windows.Forms.Button
    Friend WithEvents btnServerState As System.Windows.Forms.Button
    Friend WithEvents btnServer As System.Windows.Forms.Button
    Friend WithEvents btnTCPState As System.Windows.Forms.Button
    Friend WithEvents btnUDPState As System.Windows.Forms.Button
    Friend WithEvents btnUDP As System.Windows.Forms.Button
    Friend WithEvents btnServerDevices As System.Windows.Forms.Button
    Friend WithEvents lblEsitoPWS As System.Windows.Forms.Label
    Friend WithEvents txtEsitoPWS As System.Windows.Forms.TextBox
    Friend WithEvents lblEsitoRENREVO As System.Windows.Forms.Label
    Friend WithEvents txtEsitoRENREVO As System.Windows.Forms.TextBox
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnResetPWS As System.Windows.Forms.Button

End Class
