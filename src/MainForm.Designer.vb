<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits RL3.Windows.Forms.BaseForm

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lockBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.scheduleBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.mainBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.sendBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.msgBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.notifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.notifyContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.openToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.pauseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.abortToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.closeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.notifyToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.flickerTimer = New System.Windows.Forms.Timer(Me.components)
        Me.fileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.closeToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabControl2 = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.resultListView = New System.Windows.Forms.ListView()
        Me.size24ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.size16ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.errorListView = New System.Windows.Forms.ListView()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.iconLabel = New System.Windows.Forms.Label()
        Me.tickcountLabel = New System.Windows.Forms.Label()
        Me.informationLabel = New System.Windows.Forms.Label()
        Me.sendLabel = New System.Windows.Forms.Label()
        Me.abortButton = New System.Windows.Forms.Button()
        Me.sendGroupBox = New System.Windows.Forms.GroupBox()
        Me.customerLabel = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.scenarioLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.sendProgressBar = New System.Windows.Forms.ProgressBar()
        Me.scheduleProgressBar = New System.Windows.Forms.ProgressBar()
        Me.pauseButton = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.logDeleteButton = New System.Windows.Forms.Button()
        Me.logAllButton = New System.Windows.Forms.Button()
        Me.logSearchButton = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lastDTPicker = New System.Windows.Forms.DateTimePicker()
        Me.startDTPicker = New System.Windows.Forms.DateTimePicker()
        Me.logDataGridView = New System.Windows.Forms.DataGridView()
        Me.formMenuStrip = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.notifyContextMenuStrip.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.sendGroupBox.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.logDataGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.formMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'lockBackgroundWorker
        '
        Me.lockBackgroundWorker.WorkerReportsProgress = True
        Me.lockBackgroundWorker.WorkerSupportsCancellation = True
        '
        'scheduleBackgroundWorker
        '
        Me.scheduleBackgroundWorker.WorkerReportsProgress = True
        Me.scheduleBackgroundWorker.WorkerSupportsCancellation = True
        '
        'mainBackgroundWorker
        '
        Me.mainBackgroundWorker.WorkerReportsProgress = True
        Me.mainBackgroundWorker.WorkerSupportsCancellation = True
        '
        'sendBackgroundWorker
        '
        Me.sendBackgroundWorker.WorkerReportsProgress = True
        Me.sendBackgroundWorker.WorkerSupportsCancellation = True
        '
        'msgBackgroundWorker
        '
        Me.msgBackgroundWorker.WorkerReportsProgress = True
        Me.msgBackgroundWorker.WorkerSupportsCancellation = True
        '
        'notifyIcon
        '
        Me.notifyIcon.ContextMenuStrip = Me.notifyContextMenuStrip
        Me.notifyIcon.Text = "notifyIcon"
        Me.notifyIcon.Visible = True
        '
        'notifyContextMenuStrip
        '
        Me.notifyContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.openToolStripMenuItem, Me.ToolStripMenuItem1, Me.pauseToolStripMenuItem, Me.abortToolStripMenuItem, Me.ToolStripMenuItem2, Me.closeToolStripMenuItem})
        Me.notifyContextMenuStrip.Name = "ContextMenuStrip1"
        Me.notifyContextMenuStrip.Size = New System.Drawing.Size(233, 104)
        '
        'openToolStripMenuItem
        '
        Me.openToolStripMenuItem.Name = "openToolStripMenuItem"
        Me.openToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.openToolStripMenuItem.Text = "配信状況表示"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(229, 6)
        '
        'pauseToolStripMenuItem
        '
        Me.pauseToolStripMenuItem.Name = "pauseToolStripMenuItem"
        Me.pauseToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.pauseToolStripMenuItem.Text = "配信スケジュール監視を停止"
        '
        'abortToolStripMenuItem
        '
        Me.abortToolStripMenuItem.Name = "abortToolStripMenuItem"
        Me.abortToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.abortToolStripMenuItem.Text = "メール送信を中止"
        Me.abortToolStripMenuItem.Visible = False
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(229, 6)
        '
        'closeToolStripMenuItem
        '
        Me.closeToolStripMenuItem.Name = "closeToolStripMenuItem"
        Me.closeToolStripMenuItem.Size = New System.Drawing.Size(232, 22)
        Me.closeToolStripMenuItem.Text = "配信を終了"
        '
        'notifyToolTip
        '
        Me.notifyToolTip.IsBalloon = True
        Me.notifyToolTip.ShowAlways = True
        '
        'fileToolStripMenuItem
        '
        Me.fileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.closeToolStripMenuItem1})
        Me.fileToolStripMenuItem.Name = "fileToolStripMenuItem"
        Me.fileToolStripMenuItem.Size = New System.Drawing.Size(85, 22)
        Me.fileToolStripMenuItem.Text = "ファイル(&F)"
        '
        'closeToolStripMenuItem1
        '
        Me.closeToolStripMenuItem1.Name = "closeToolStripMenuItem1"
        Me.closeToolStripMenuItem1.Size = New System.Drawing.Size(154, 22)
        Me.closeToolStripMenuItem1.Text = "配信を終了(&X)"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Font = New System.Drawing.Font("メイリオ", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TabControl1.ImageList = Me.size24ImageList
        Me.TabControl1.ItemSize = New System.Drawing.Size(100, 30)
        Me.TabControl1.Location = New System.Drawing.Point(0, 26)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(584, 387)
        Me.TabControl1.TabIndex = 1
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.TabControl2)
        Me.TabPage1.Controls.Add(Me.Panel1)
        Me.TabPage1.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TabPage1.ImageKey = "Send (Email) Web site24.png"
        Me.TabPage1.Location = New System.Drawing.Point(4, 34)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(576, 349)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "配信 "
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabControl2
        '
        Me.TabControl2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl2.Controls.Add(Me.TabPage3)
        Me.TabControl2.Controls.Add(Me.TabPage4)
        Me.TabControl2.Location = New System.Drawing.Point(6, 216)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(564, 127)
        Me.TabControl2.TabIndex = 1
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.resultListView)
        Me.TabPage3.ImageIndex = 39
        Me.TabPage3.Location = New System.Drawing.Point(4, 27)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(556, 96)
        Me.TabPage3.TabIndex = 0
        Me.TabPage3.Text = " 結果 "
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'resultListView
        '
        Me.resultListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.resultListView.FullRowSelect = True
        Me.resultListView.LargeImageList = Me.size24ImageList
        Me.resultListView.Location = New System.Drawing.Point(3, 3)
        Me.resultListView.Name = "resultListView"
        Me.resultListView.ShowItemToolTips = True
        Me.resultListView.Size = New System.Drawing.Size(550, 90)
        Me.resultListView.SmallImageList = Me.size16ImageList
        Me.resultListView.TabIndex = 0
        Me.resultListView.UseCompatibleStateImageBehavior = False
        Me.resultListView.View = System.Windows.Forms.View.Details
        '
        'size24ImageList
        '
        Me.size24ImageList.ImageStream = CType(resources.GetObject("size24ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.size24ImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.size24ImageList.Images.SetKeyName(0, "009_HighPriority_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(1, "010_LowPriority_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(2, "109_AllAnnotations_Complete_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(3, "109_AllAnnotations_Default_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(4, "109_AllAnnotations_Error_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(5, "109_AllAnnotations_Help_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(6, "109_AllAnnotations_Info_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(7, "109_AllAnnotations_Warning_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(8, "112_RefreshArrow_Blue_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(9, "112_RefreshArrow_Green_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(10, "327_Options_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(11, "1380_wall_clockFINAL_24x24.png")
        Me.size24ImageList.Images.SetKeyName(12, "1385_Disable_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(13, "Add24.png")
        Me.size24ImageList.Images.SetKeyName(14, "Alert24.png")
        Me.size24ImageList.Images.SetKeyName(15, "Calendar24.png")
        Me.size24ImageList.Images.SetKeyName(16, "Calendar Add24.png")
        Me.size24ImageList.Images.SetKeyName(17, "Calendar Alert24.png")
        Me.size24ImageList.Images.SetKeyName(18, "Calendar Backward24.png")
        Me.size24ImageList.Images.SetKeyName(19, "Calendar Black24.png")
        Me.size24ImageList.Images.SetKeyName(20, "Calendar Blue24.png")
        Me.size24ImageList.Images.SetKeyName(21, "Calendar Cancel24.png")
        Me.size24ImageList.Images.SetKeyName(22, "Calendar Delete24.png")
        Me.size24ImageList.Images.SetKeyName(23, "Calendar Edit24.png")
        Me.size24ImageList.Images.SetKeyName(24, "Calendar Error24.png")
        Me.size24ImageList.Images.SetKeyName(25, "Calendar Find24.png")
        Me.size24ImageList.Images.SetKeyName(26, "Calendar Forward24.png")
        Me.size24ImageList.Images.SetKeyName(27, "Calendar Green24.png")
        Me.size24ImageList.Images.SetKeyName(28, "Calendar Grey24.png")
        Me.size24ImageList.Images.SetKeyName(29, "Calendar Grey Metallic24.png")
        Me.size24ImageList.Images.SetKeyName(30, "Calendar Make Favorite24.png")
        Me.size24ImageList.Images.SetKeyName(31, "Calendar Make New24.png")
        Me.size24ImageList.Images.SetKeyName(32, "Calendar Money24.png")
        Me.size24ImageList.Images.SetKeyName(33, "Calendar OK24.png")
        Me.size24ImageList.Images.SetKeyName(34, "Calendar Orange24.png")
        Me.size24ImageList.Images.SetKeyName(35, "Calendar Purple24.png")
        Me.size24ImageList.Images.SetKeyName(36, "Calendar Red24.png")
        Me.size24ImageList.Images.SetKeyName(37, "Calendar Remove24.png")
        Me.size24ImageList.Images.SetKeyName(38, STATUS_ICON_SEARCH)
        Me.size24ImageList.Images.SetKeyName(39, "Calendar Yellow24.png")
        Me.size24ImageList.Images.SetKeyName(40, "Cancel24.png")
        Me.size24ImageList.Images.SetKeyName(41, "Delete24.png")
        Me.size24ImageList.Images.SetKeyName(42, "Disable24.png")
        Me.size24ImageList.Images.SetKeyName(43, "Edit (Pencil)24.png")
        Me.size24ImageList.Images.SetKeyName(44, "Enable24.png")
        Me.size24ImageList.Images.SetKeyName(45, STATUS_ICON_RUN)
        Me.size24ImageList.Images.SetKeyName(46, "Error24.png")
        Me.size24ImageList.Images.SetKeyName(47, "Exclamation24.png")
        Me.size24ImageList.Images.SetKeyName(48, STATUS_ICON_STOP)
        Me.size24ImageList.Images.SetKeyName(49, "Group of Users24.png")
        Me.size24ImageList.Images.SetKeyName(50, "Group of Users Add24.png")
        Me.size24ImageList.Images.SetKeyName(51, "Group of Users Alert24.png")
        Me.size24ImageList.Images.SetKeyName(52, "Group of Users Delete24.png")
        Me.size24ImageList.Images.SetKeyName(53, "Group of Users Edit24.png")
        Me.size24ImageList.Images.SetKeyName(54, "Group of Users Error24.png")
        Me.size24ImageList.Images.SetKeyName(55, "Group of Users Find24.png")
        Me.size24ImageList.Images.SetKeyName(56, "Group of Users Forbidden24.png")
        Me.size24ImageList.Images.SetKeyName(57, "Group of Users Locked24.png")
        Me.size24ImageList.Images.SetKeyName(58, "Group of Users Locked (Yellow)24.png")
        Me.size24ImageList.Images.SetKeyName(59, "Group of Users OK24.png")
        Me.size24ImageList.Images.SetKeyName(60, "Group of Users Remove24.png")
        Me.size24ImageList.Images.SetKeyName(61, "Group of Users Search24.png")
        Me.size24ImageList.Images.SetKeyName(62, "Help24.png")
        Me.size24ImageList.Images.SetKeyName(63, "history_24x24.png")
        Me.size24ImageList.Images.SetKeyName(64, "Information24.png")
        Me.size24ImageList.Images.SetKeyName(65, "magnify_24x24.png")
        Me.size24ImageList.Images.SetKeyName(66, "OK24.png")
        Me.size24ImageList.Images.SetKeyName(67, "PendingRequest_24x24_72.png")
        Me.size24ImageList.Images.SetKeyName(68, "Refresh24.png")
        Me.size24ImageList.Images.SetKeyName(69, "Remove (Delete)24.png")
        Me.size24ImageList.Images.SetKeyName(70, "Security24.png")
        Me.size24ImageList.Images.SetKeyName(71, "Send (Email)24.png")
        Me.size24ImageList.Images.SetKeyName(72, "Send (Email) Add24.png")
        Me.size24ImageList.Images.SetKeyName(73, "Send (Email) Alert24.png")
        Me.size24ImageList.Images.SetKeyName(74, "Send (Email) Backward24.png")
        Me.size24ImageList.Images.SetKeyName(75, "Send (Email) Delete24.png")
        Me.size24ImageList.Images.SetKeyName(76, "Send (Email) Edit24.png")
        Me.size24ImageList.Images.SetKeyName(77, "Send (Email) Error24.png")
        Me.size24ImageList.Images.SetKeyName(78, "Send (Email) Explore Classic24.png")
        Me.size24ImageList.Images.SetKeyName(79, "Send (Email) Explore Compass24.png")
        Me.size24ImageList.Images.SetKeyName(80, "Send (Email) Explore Compass Rose24.png")
        Me.size24ImageList.Images.SetKeyName(81, "Send (Email) Find24.png")
        Me.size24ImageList.Images.SetKeyName(82, STATUS_ICON_SEND)
        Me.size24ImageList.Images.SetKeyName(83, "Send (Email) Link24.png")
        Me.size24ImageList.Images.SetKeyName(84, "Send (Email) Locked24.png")
        Me.size24ImageList.Images.SetKeyName(85, "Send (Email) Locked (Yellow)24.png")
        Me.size24ImageList.Images.SetKeyName(86, "Send (Email) OK24.png")
        Me.size24ImageList.Images.SetKeyName(87, "Send (Email) Remove24.png")
        Me.size24ImageList.Images.SetKeyName(88, "Send (Email) Search24.png")
        Me.size24ImageList.Images.SetKeyName(89, "Send (Email) Web site24.png")
        Me.size24ImageList.Images.SetKeyName(90, "Settings24.png")
        Me.size24ImageList.Images.SetKeyName(91, "stopwatch_24x24.png")
        Me.size24ImageList.Images.SetKeyName(92, "User24.png")
        Me.size24ImageList.Images.SetKeyName(93, "User Add24.png")
        Me.size24ImageList.Images.SetKeyName(94, "User Alert24.png")
        Me.size24ImageList.Images.SetKeyName(95, "User Delete24.png")
        Me.size24ImageList.Images.SetKeyName(96, "User Edit24.png")
        Me.size24ImageList.Images.SetKeyName(97, "User Error24.png")
        Me.size24ImageList.Images.SetKeyName(98, "User Find24.png")
        Me.size24ImageList.Images.SetKeyName(99, "User Forbidden24.png")
        Me.size24ImageList.Images.SetKeyName(100, "User Locked24.png")
        Me.size24ImageList.Images.SetKeyName(101, "User Locked (Yellow)24.png")
        Me.size24ImageList.Images.SetKeyName(102, "User OK24.png")
        Me.size24ImageList.Images.SetKeyName(103, "User Remove24.png")
        Me.size24ImageList.Images.SetKeyName(104, "User Search24.png")
        '
        'size16ImageList
        '
        Me.size16ImageList.ImageStream = CType(resources.GetObject("size16ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.size16ImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.size16ImageList.Images.SetKeyName(0, "009_HighPriority_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(1, "010_LowPriority_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(2, LISTVIEW_ICON_SUCCESS)
        Me.size16ImageList.Images.SetKeyName(3, "109_AllAnnotations_Default_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(4, LISTVIEW_ICON_ERROR)
        Me.size16ImageList.Images.SetKeyName(5, "109_AllAnnotations_Help_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(6, LISTVIEW_ICON_INFO)
        Me.size16ImageList.Images.SetKeyName(7, LISTVIEW_ICON_WARNING)
        Me.size16ImageList.Images.SetKeyName(8, "112_RefreshArrow_Blue_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(9, "112_RefreshArrow_Green_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(10, "327_Options_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(11, "1380_wall_clockFINAL_16x16.png")
        Me.size16ImageList.Images.SetKeyName(12, "1385_Disable_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(13, "Add16.png")
        Me.size16ImageList.Images.SetKeyName(14, "Alert16.png")
        Me.size16ImageList.Images.SetKeyName(15, "Calendar16.png")
        Me.size16ImageList.Images.SetKeyName(16, "Calendar Add16.png")
        Me.size16ImageList.Images.SetKeyName(17, NOTIFY_ICON_WARNING)
        Me.size16ImageList.Images.SetKeyName(18, "Calendar Backward16.png")
        Me.size16ImageList.Images.SetKeyName(19, "Calendar Black16.png")
        Me.size16ImageList.Images.SetKeyName(20, "Calendar Blue16.png")
        Me.size16ImageList.Images.SetKeyName(21, NOTIFY_ICON_ERROR)
        Me.size16ImageList.Images.SetKeyName(22, "Calendar Delete16.png")
        Me.size16ImageList.Images.SetKeyName(23, "Calendar Edit16.png")
        Me.size16ImageList.Images.SetKeyName(24, "Calendar Error16.png")
        Me.size16ImageList.Images.SetKeyName(25, "Calendar Find16.png")
        Me.size16ImageList.Images.SetKeyName(26, "Calendar Forward16.png")
        Me.size16ImageList.Images.SetKeyName(27, NOTIFY_ICON_IDLE)
        Me.size16ImageList.Images.SetKeyName(28, "Calendar Grey16.png")
        Me.size16ImageList.Images.SetKeyName(29, "Calendar Grey Metallic16.png")
        Me.size16ImageList.Images.SetKeyName(30, "Calendar Make Favorite16.png")
        Me.size16ImageList.Images.SetKeyName(31, "Calendar Make New16.png")
        Me.size16ImageList.Images.SetKeyName(32, "Calendar Money16.png")
        Me.size16ImageList.Images.SetKeyName(33, "Calendar OK16.png")
        Me.size16ImageList.Images.SetKeyName(34, "Calendar Orange16.png")
        Me.size16ImageList.Images.SetKeyName(35, "Calendar Purple16.png")
        Me.size16ImageList.Images.SetKeyName(36, "Calendar Red16.png")
        Me.size16ImageList.Images.SetKeyName(37, "Calendar Remove16.png")
        Me.size16ImageList.Images.SetKeyName(38, "Calendar Search16.png")
        Me.size16ImageList.Images.SetKeyName(39, "Calendar Yellow16.png")
        Me.size16ImageList.Images.SetKeyName(40, "Cancel16.png")
        Me.size16ImageList.Images.SetKeyName(41, "Delete16.png")
        Me.size16ImageList.Images.SetKeyName(42, "Disable16.png")
        Me.size16ImageList.Images.SetKeyName(43, "Edit (Pencil)16.png")
        Me.size16ImageList.Images.SetKeyName(44, "Enable16.png")
        Me.size16ImageList.Images.SetKeyName(45, "Enable Convex16.png")
        Me.size16ImageList.Images.SetKeyName(46, "Error16.png")
        Me.size16ImageList.Images.SetKeyName(47, "Exclamation16.png")
        Me.size16ImageList.Images.SetKeyName(48, "Forbidden16.png")
        Me.size16ImageList.Images.SetKeyName(49, "Group of Users16.png")
        Me.size16ImageList.Images.SetKeyName(50, "Group of Users Add16.png")
        Me.size16ImageList.Images.SetKeyName(51, "Group of Users Alert16.png")
        Me.size16ImageList.Images.SetKeyName(52, "Group of Users Delete16.png")
        Me.size16ImageList.Images.SetKeyName(53, "Group of Users Edit16.png")
        Me.size16ImageList.Images.SetKeyName(54, "Group of Users Error16.png")
        Me.size16ImageList.Images.SetKeyName(55, "Group of Users Find16.png")
        Me.size16ImageList.Images.SetKeyName(56, "Group of Users Forbidden16.png")
        Me.size16ImageList.Images.SetKeyName(57, "Group of Users Locked16.png")
        Me.size16ImageList.Images.SetKeyName(58, "Group of Users Locked (Yellow)16.png")
        Me.size16ImageList.Images.SetKeyName(59, "Group of Users OK16.png")
        Me.size16ImageList.Images.SetKeyName(60, "Group of Users Remove16.png")
        Me.size16ImageList.Images.SetKeyName(61, "Group of Users Search16.png")
        Me.size16ImageList.Images.SetKeyName(62, "Help16.png")
        Me.size16ImageList.Images.SetKeyName(63, "history_16x16.png")
        Me.size16ImageList.Images.SetKeyName(64, "Information16.png")
        Me.size16ImageList.Images.SetKeyName(65, "magnify_16x16.png")
        Me.size16ImageList.Images.SetKeyName(66, "OK16.png")
        Me.size16ImageList.Images.SetKeyName(67, "pending_request_16x16_72.png")
        Me.size16ImageList.Images.SetKeyName(68, "Refresh16.png")
        Me.size16ImageList.Images.SetKeyName(69, "Remove (Delete)16.png")
        Me.size16ImageList.Images.SetKeyName(70, "Security16.png")
        Me.size16ImageList.Images.SetKeyName(71, "Send (Email)16.png")
        Me.size16ImageList.Images.SetKeyName(72, "Send (Email) Add16.png")
        Me.size16ImageList.Images.SetKeyName(73, "Send (Email) Alert16.png")
        Me.size16ImageList.Images.SetKeyName(74, "Send (Email) Backward16.png")
        Me.size16ImageList.Images.SetKeyName(75, "Send (Email) Delete16.png")
        Me.size16ImageList.Images.SetKeyName(76, "Send (Email) Edit16.png")
        Me.size16ImageList.Images.SetKeyName(77, "Send (Email) Error16.png")
        Me.size16ImageList.Images.SetKeyName(78, "Send (Email) Explore Classic16.png")
        Me.size16ImageList.Images.SetKeyName(79, "Send (Email) Explore Compass16.png")
        Me.size16ImageList.Images.SetKeyName(80, "Send (Email) Explore Compass Rose16.png")
        Me.size16ImageList.Images.SetKeyName(81, "Send (Email) Find16.png")
        Me.size16ImageList.Images.SetKeyName(82, NOTIFY_ICON_SEND)
        Me.size16ImageList.Images.SetKeyName(83, "Send (Email) Link16.png")
        Me.size16ImageList.Images.SetKeyName(84, "Send (Email) Locked16.png")
        Me.size16ImageList.Images.SetKeyName(85, "Send (Email) Locked (Yellow)16.png")
        Me.size16ImageList.Images.SetKeyName(86, "Send (Email) OK16.png")
        Me.size16ImageList.Images.SetKeyName(87, "Send (Email) Remove16.png")
        Me.size16ImageList.Images.SetKeyName(88, "Send (Email) Search16.png")
        Me.size16ImageList.Images.SetKeyName(89, "Send (Email) Web site16.png")
        Me.size16ImageList.Images.SetKeyName(90, "Settings16.png")
        Me.size16ImageList.Images.SetKeyName(91, "stopwatch_16x16.png")
        Me.size16ImageList.Images.SetKeyName(92, "User16.png")
        Me.size16ImageList.Images.SetKeyName(93, "User Add16.png")
        Me.size16ImageList.Images.SetKeyName(94, "User Alert16.png")
        Me.size16ImageList.Images.SetKeyName(95, "User Delete16.png")
        Me.size16ImageList.Images.SetKeyName(96, "User Edit16.png")
        Me.size16ImageList.Images.SetKeyName(97, "User Error16.png")
        Me.size16ImageList.Images.SetKeyName(98, "User Find16.png")
        Me.size16ImageList.Images.SetKeyName(99, "User Forbidden16.png")
        Me.size16ImageList.Images.SetKeyName(100, "User Locked16.png")
        Me.size16ImageList.Images.SetKeyName(101, "User Locked (Yellow)16.png")
        Me.size16ImageList.Images.SetKeyName(102, "User OK16.png")
        Me.size16ImageList.Images.SetKeyName(103, "User Remove16.png")
        Me.size16ImageList.Images.SetKeyName(104, "User Search16.png")
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.errorListView)
        Me.TabPage4.ImageIndex = 77
        Me.TabPage4.Location = New System.Drawing.Point(4, 27)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(556, 96)
        Me.TabPage4.TabIndex = 1
        Me.TabPage4.Text = " エラー "
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'errorListView
        '
        Me.errorListView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.errorListView.FullRowSelect = True
        Me.errorListView.LargeImageList = Me.size24ImageList
        Me.errorListView.Location = New System.Drawing.Point(3, 3)
        Me.errorListView.Name = "errorListView"
        Me.errorListView.ShowItemToolTips = True
        Me.errorListView.Size = New System.Drawing.Size(550, 90)
        Me.errorListView.SmallImageList = Me.size16ImageList
        Me.errorListView.TabIndex = 0
        Me.errorListView.UseCompatibleStateImageBehavior = False
        Me.errorListView.View = System.Windows.Forms.View.Details
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.iconLabel)
        Me.Panel1.Controls.Add(Me.tickcountLabel)
        Me.Panel1.Controls.Add(Me.informationLabel)
        Me.Panel1.Controls.Add(Me.sendLabel)
        Me.Panel1.Controls.Add(Me.abortButton)
        Me.Panel1.Controls.Add(Me.sendGroupBox)
        Me.Panel1.Controls.Add(Me.sendProgressBar)
        Me.Panel1.Controls.Add(Me.scheduleProgressBar)
        Me.Panel1.Controls.Add(Me.pauseButton)
        Me.Panel1.Location = New System.Drawing.Point(6, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(564, 205)
        Me.Panel1.TabIndex = 0
        '
        'iconLabel
        '
        Me.iconLabel.ImageKey = STATUS_ICON_SEARCH
        Me.iconLabel.ImageList = Me.size24ImageList
        Me.iconLabel.Location = New System.Drawing.Point(3, 7)
        Me.iconLabel.Name = "iconLabel"
        Me.iconLabel.Size = New System.Drawing.Size(32, 32)
        Me.iconLabel.TabIndex = 0
        '
        'tickcountLabel
        '
        Me.tickcountLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tickcountLabel.AutoSize = True
        Me.tickcountLabel.Location = New System.Drawing.Point(9, 87)
        Me.tickcountLabel.Name = "tickcountLabel"
        Me.tickcountLabel.Size = New System.Drawing.Size(61, 18)
        Me.tickcountLabel.TabIndex = 3
        Me.tickcountLabel.Text = "tickcount"
        '
        'informationLabel
        '
        Me.informationLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.informationLabel.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.informationLabel.Location = New System.Drawing.Point(41, 3)
        Me.informationLabel.Name = "informationLabel"
        Me.informationLabel.Size = New System.Drawing.Size(410, 40)
        Me.informationLabel.TabIndex = 1
        Me.informationLabel.Text = "information"
        Me.informationLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'sendLabel
        '
        Me.sendLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sendLabel.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.sendLabel.Location = New System.Drawing.Point(9, 47)
        Me.sendLabel.Name = "sendLabel"
        Me.sendLabel.Size = New System.Drawing.Size(442, 40)
        Me.sendLabel.TabIndex = 2
        Me.sendLabel.Text = "sendprocess"
        Me.sendLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'abortButton
        '
        Me.abortButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.abortButton.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.abortButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.abortButton.ImageKey = "Annotate_Error.ico"
        Me.abortButton.Location = New System.Drawing.Point(457, 106)
        Me.abortButton.Name = "abortButton"
        Me.abortButton.Size = New System.Drawing.Size(103, 27)
        Me.abortButton.TabIndex = 8
        Me.abortButton.Text = "送信中止"
        Me.abortButton.UseVisualStyleBackColor = True
        '
        'sendGroupBox
        '
        Me.sendGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sendGroupBox.Controls.Add(Me.customerLabel)
        Me.sendGroupBox.Controls.Add(Me.Label2)
        Me.sendGroupBox.Controls.Add(Me.scenarioLabel)
        Me.sendGroupBox.Controls.Add(Me.Label1)
        Me.sendGroupBox.Location = New System.Drawing.Point(4, 137)
        Me.sendGroupBox.Name = "sendGroupBox"
        Me.sendGroupBox.Size = New System.Drawing.Size(556, 65)
        Me.sendGroupBox.TabIndex = 5
        Me.sendGroupBox.TabStop = False
        Me.sendGroupBox.Text = "配信情報"
        '
        'customerLabel
        '
        Me.customerLabel.AutoSize = True
        Me.customerLabel.Location = New System.Drawing.Point(87, 39)
        Me.customerLabel.Name = "customerLabel"
        Me.customerLabel.Size = New System.Drawing.Size(63, 18)
        Me.customerLabel.TabIndex = 3
        Me.customerLabel.Text = "customer"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 39)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 18)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "顧客："
        '
        'scenarioLabel
        '
        Me.scenarioLabel.AutoSize = True
        Me.scenarioLabel.Location = New System.Drawing.Point(87, 18)
        Me.scenarioLabel.Name = "scenarioLabel"
        Me.scenarioLabel.Size = New System.Drawing.Size(56, 18)
        Me.scenarioLabel.TabIndex = 1
        Me.scenarioLabel.Text = "scenario"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 18)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "シナリオ："
        '
        'sendProgressBar
        '
        Me.sendProgressBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sendProgressBar.Location = New System.Drawing.Point(4, 108)
        Me.sendProgressBar.Name = "sendProgressBar"
        Me.sendProgressBar.Size = New System.Drawing.Size(447, 23)
        Me.sendProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.sendProgressBar.TabIndex = 4
        '
        'scheduleProgressBar
        '
        Me.scheduleProgressBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.scheduleProgressBar.Location = New System.Drawing.Point(457, 3)
        Me.scheduleProgressBar.MarqueeAnimationSpeed = 50
        Me.scheduleProgressBar.Name = "scheduleProgressBar"
        Me.scheduleProgressBar.Size = New System.Drawing.Size(103, 23)
        Me.scheduleProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.scheduleProgressBar.TabIndex = 6
        '
        'pauseButton
        '
        Me.pauseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pauseButton.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.pauseButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.pauseButton.ImageKey = STATUS_ICON_STOP
        Me.pauseButton.ImageList = Me.size24ImageList
        Me.pauseButton.Location = New System.Drawing.Point(457, 28)
        Me.pauseButton.Name = "pauseButton"
        Me.pauseButton.Size = New System.Drawing.Size(103, 40)
        Me.pauseButton.TabIndex = 7
        Me.pauseButton.Text = "　　監視停止"
        Me.pauseButton.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Panel2)
        Me.TabPage2.Controls.Add(Me.logDataGridView)
        Me.TabPage2.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TabPage2.ImageKey = "history_24x24.png"
        Me.TabPage2.Location = New System.Drawing.Point(4, 34)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(576, 349)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "履歴 "
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.Controls.Add(Me.logDeleteButton)
        Me.Panel2.Controls.Add(Me.logAllButton)
        Me.Panel2.Controls.Add(Me.logSearchButton)
        Me.Panel2.Controls.Add(Me.Label4)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.lastDTPicker)
        Me.Panel2.Controls.Add(Me.startDTPicker)
        Me.Panel2.Location = New System.Drawing.Point(6, 6)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(564, 31)
        Me.Panel2.TabIndex = 1
        '
        'logDeleteButton
        '
        Me.logDeleteButton.Location = New System.Drawing.Point(506, 0)
        Me.logDeleteButton.Name = "logDeleteButton"
        Me.logDeleteButton.Size = New System.Drawing.Size(55, 31)
        Me.logDeleteButton.TabIndex = 6
        Me.logDeleteButton.Text = "削除"
        Me.logDeleteButton.UseVisualStyleBackColor = True
        '
        'logAllButton
        '
        Me.logAllButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.logAllButton.Location = New System.Drawing.Point(3, 0)
        Me.logAllButton.Name = "logAllButton"
        Me.logAllButton.Size = New System.Drawing.Size(75, 31)
        Me.logAllButton.TabIndex = 0
        Me.logAllButton.Text = "全て表示"
        Me.logAllButton.UseVisualStyleBackColor = True
        '
        'logSearchButton
        '
        Me.logSearchButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.logSearchButton.Location = New System.Drawing.Point(445, 0)
        Me.logSearchButton.Name = "logSearchButton"
        Me.logSearchButton.Size = New System.Drawing.Size(55, 31)
        Me.logSearchButton.TabIndex = 5
        Me.logSearchButton.Text = "検索"
        Me.logSearchButton.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(278, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(20, 18)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "～"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(87, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(44, 18)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "絞込み"
        '
        'lastDTPicker
        '
        Me.lastDTPicker.Location = New System.Drawing.Point(304, 3)
        Me.lastDTPicker.Name = "lastDTPicker"
        Me.lastDTPicker.Size = New System.Drawing.Size(135, 25)
        Me.lastDTPicker.TabIndex = 4
        '
        'startDTPicker
        '
        Me.startDTPicker.Location = New System.Drawing.Point(137, 3)
        Me.startDTPicker.Name = "startDTPicker"
        Me.startDTPicker.Size = New System.Drawing.Size(135, 25)
        Me.startDTPicker.TabIndex = 2
        '
        'logDataGridView
        '
        Me.logDataGridView.AllowUserToAddRows = False
        Me.logDataGridView.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.logDataGridView.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.logDataGridView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.logDataGridView.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.logDataGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.logDataGridView.DefaultCellStyle = DataGridViewCellStyle2
        Me.logDataGridView.Location = New System.Drawing.Point(6, 43)
        Me.logDataGridView.MultiSelect = False
        Me.logDataGridView.Name = "logDataGridView"
        Me.logDataGridView.ReadOnly = True
        Me.logDataGridView.RowHeadersVisible = False
        Me.logDataGridView.RowTemplate.Height = 21
        Me.logDataGridView.Size = New System.Drawing.Size(564, 300)
        Me.logDataGridView.TabIndex = 0
        '
        'formMenuStrip
        '
        Me.formMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.fileToolStripMenuItem})
        Me.formMenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.formMenuStrip.Name = "formMenuStrip"
        Me.formMenuStrip.Size = New System.Drawing.Size(584, 26)
        Me.formMenuStrip.TabIndex = 0
        Me.formMenuStrip.Text = "MenuStrip1"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(32, 19)
        '
        'MainForm
        '
        Me.AllowGradient = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 413)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.formMenuStrip)
        Me.GradientBegin = System.Drawing.Color.SeaGreen
        Me.GradientEnd = System.Drawing.Color.LightGreen
        Me.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.Horizontal
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(600, 450)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MainForm"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.notifyContextMenuStrip.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabControl2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage4.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.sendGroupBox.ResumeLayout(False)
        Me.sendGroupBox.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.logDataGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.formMenuStrip.ResumeLayout(False)
        Me.formMenuStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lockBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents scheduleBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents mainBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents sendBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents msgBackgroundWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents notifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents notifyContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents closeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents openToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents notifyToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents flickerTimer As System.Windows.Forms.Timer
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pauseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents abortToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents fileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents closeToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabControl2 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents scheduleProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents pauseButton As System.Windows.Forms.Button
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents logDataGridView As System.Windows.Forms.DataGridView
    Friend WithEvents abortButton As System.Windows.Forms.Button
    Friend WithEvents sendProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents tickcountLabel As System.Windows.Forms.Label
    Friend WithEvents sendLabel As System.Windows.Forms.Label
    Friend WithEvents sendGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents customerLabel As System.Windows.Forms.Label
    Friend WithEvents scenarioLabel As System.Windows.Forms.Label
    Friend WithEvents informationLabel As System.Windows.Forms.Label
    Friend WithEvents iconLabel As System.Windows.Forms.Label
    Friend WithEvents resultListView As System.Windows.Forms.ListView
    Friend WithEvents errorListView As System.Windows.Forms.ListView
    Friend WithEvents size24ImageList As System.Windows.Forms.ImageList
    Friend WithEvents size16ImageList As System.Windows.Forms.ImageList
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lastDTPicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents startDTPicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents logDeleteButton As System.Windows.Forms.Button
    Friend WithEvents logSearchButton As System.Windows.Forms.Button
    Friend WithEvents logAllButton As System.Windows.Forms.Button
    Friend WithEvents formMenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
End Class
