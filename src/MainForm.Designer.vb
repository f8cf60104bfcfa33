Partial Public NotInheritable Class MainForm
    Inherits System.Windows.Forms.Form

    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container()
        Me.IconList = New System.Windows.Forms.ImageList(Me._components)
        Me.RefreshTimer = New System.Windows.Forms.Timer(Me._components)
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me._components)
        Me.FolderDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.MainContextMenu = New System.Windows.Forms.ContextMenuStrip(Me._components)
        Me.OpenMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.miTransfer = New System.Windows.Forms.ToolStripMenuItem()
        Me.miTransferCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.miTransferDebugLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.miDestMountPointEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveDialog = New System.Windows.Forms.SaveFileDialog()
        Me.ListContextMenu = New System.Windows.Forms.ContextMenuStrip(Me._components)
        Me.SelectAllMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeselectMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateTimer = New System.Windows.Forms.Timer(Me._components)
        Me.SaveImageDialog = New System.Windows.Forms.SaveFileDialog()
        Me.cmsPartition = New System.Windows.Forms.ContextMenuStrip(Me._components)
        Me.miContainedDrives = New System.Windows.Forms.ToolStripMenuItem()
        Me.miChildrenDetails = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenImageDialog = New System.Windows.Forms.OpenFileDialog()
        Me.cmsDrive = New System.Windows.Forms.ContextMenuStrip(Me._components)
        Me.miPropertiesDrive = New System.Windows.Forms.ToolStripMenuItem()
        Me.miEditDrive = New System.Windows.Forms.ToolStripMenuItem()
        Me.miCloneDrive = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsImage = New System.Windows.Forms.ContextMenuStrip(Me._components)
        Me.miProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.miBrowseImageVdev = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectImageDialog = New System.Windows.Forms.OpenFileDialog()
        Me.SourceJob = New CellTable()
        Me.PrimaryJob = New CellTable()
        Me.SecondaryLabel = New System.Windows.Forms.Label()
        Me.MinimizeButton = New System.Windows.Forms.Button()
        Me.PauseButton = New System.Windows.Forms.Button()
        Me.CancelActionButton = New System.Windows.Forms.Button()
        Me.SkipButton = New System.Windows.Forms.Button()
        Me.DetailsButton = New System.Windows.Forms.Button()
        Me.DetailSplitter = New System.Windows.Forms.SplitContainer()
        Me.BackupJob = New CellTable()
        Me.DatasetList = New FileListPanel()
        Me.CountColumn = New System.Windows.Forms.ColumnHeader()
        Me.NameColumn = New System.Windows.Forms.ColumnHeader()
        Me.SizeColumn = New System.Windows.Forms.ColumnHeader()
        Me.DateColumn = New System.Windows.Forms.ColumnHeader()
        Me.ProgressColumn = New System.Windows.Forms.ColumnHeader()
        Me.TargetColumn = New System.Windows.Forms.ColumnHeader()
        Me.StatusColumn = New System.Windows.Forms.ColumnHeader()
        Me.ErrorColumn = New System.Windows.Forms.ColumnHeader()
        Me.PathColumn = New System.Windows.Forms.ColumnHeader()
        Me.SelectColumn = New System.Windows.Forms.ColumnHeader()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.HeaderLabel = New System.Windows.Forms.Label()
        Me.MainSplitter = New System.Windows.Forms.SplitContainer()
        Me.FolderTree = New System.Windows.Forms.TreeView()
        Me.ItemList = New System.Windows.Forms.ListView()
        Me.Job = New CellTable()
        Me.Session = New CopySession()
        Me.RecoveryJob = New CellTable()
        Me.StartButton = New System.Windows.Forms.Button()
        Me.HelpActionButton = New System.Windows.Forms.Button()
        Me.ProgressTracker = New ProgressLabel()
        Me.AuditJob = New CellTable()
        Me.SummaryLabel = New System.Windows.Forms.Label()
        Me.DetailLabel = New System.Windows.Forms.Label()
        Me.LogWriter = New StatusPanel()
        Me.AbortButton = New System.Windows.Forms.Button()
        Me.TotalProgress = New System.Windows.Forms.ProgressBar()
        Me.StatusText = New System.Windows.Forms.Label()
        Me.tlpCreateDestinationDirectory = New CellTable()
        Me.lblCreateDestinationDirectory = New System.Windows.Forms.Label()
        Me.pnlDestinationParameterAndGroup = New System.Windows.Forms.Panel()
        Me.tlpDestinationParameterAndGroup = New System.Windows.Forms.TableLayoutPanel()
        Me.grpDestinationParameters = New System.Windows.Forms.GroupBox()
        Me.tlpDestinationParameter = New CellTable()
        Me.chkAllowDestinationOverwrite = New System.Windows.Forms.CheckBox()
        Me.chkAllowDestinationErrased = New System.Windows.Forms.CheckBox()
        Me.grpDestinationCipher = New System.Windows.Forms.GroupBox()
        Me.grpDestinationContainer = New System.Windows.Forms.GroupBox()
        Me.tlpContainer = New System.Windows.Forms.TableLayoutPanel()
        Me.btnSelectContainerFile = New System.Windows.Forms.Button()
        Me.btnCreateContainerFile = New System.Windows.Forms.Button()
        Me.lblContainer = New System.Windows.Forms.Label()
        Me.grpDestinationHash = New System.Windows.Forms.GroupBox()
        Me.tlpHash = New CellTable()
        Me.lvHash = New System.Windows.Forms.ListView()
        Me.FirstHashColumn = New System.Windows.Forms.ColumnHeader()
        Me.SecondHashColumn = New System.Windows.Forms.ColumnHeader()
        Me.btnDestinationAddHash = New System.Windows.Forms.Button()
        Me.btnDestinationRemoveHash = New System.Windows.Forms.Button()
        Me.grpDestinationSiphonType = New System.Windows.Forms.GroupBox()
        Me.cmbDestinationSiphonType = New System.Windows.Forms.ComboBox()
        Me.grpDestinationApp = New System.Windows.Forms.GroupBox()
        Me.tlpDestinationApp = New System.Windows.Forms.TableLayoutPanel()
        Me.chkDestinationUseUserThread = New System.Windows.Forms.CheckBox()
        Me.btnCreateZpool = New System.Windows.Forms.Button()
        Me.VerifyJob = New CellTable()
        Me.EtaLabel = New System.Windows.Forms.Label()
        Me.Tabs = New System.Windows.Forms.TabControl()
        Me.LogPage = New System.Windows.Forms.TabPage()
        Me.TargetJob = New CellTable()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.OverallProgress = New System.Windows.Forms.ProgressBar()
        Me.SpeedLabel = New System.Windows.Forms.Label()
        Me.FooterLabel = New System.Windows.Forms.Label()
        Me.trbReservedSpace = New System.Windows.Forms.ProgressBar()
        Me.SizeLabel = New System.Windows.Forms.Label()
        Me.FileProgress = New System.Windows.Forms.ProgressBar()
        Me.TimeLabel = New System.Windows.Forms.Label()
        Me.lblReservedAmount = New System.Windows.Forms.Label()
        Me.SecondaryProgress = New System.Windows.Forms.ProgressBar()
        Me.ElapsedLabel = New System.Windows.Forms.Label()
        Me.RetryButton = New System.Windows.Forms.Button()
        Me.PrimaryLabel = New System.Windows.Forms.Label()
        Me.sp1 = New System.Windows.Forms.Panel()
        Me.sp4 = New System.Windows.Forms.Panel()
        Me.sp9 = New System.Windows.Forms.Panel()
        Me.sp2 = New System.Windows.Forms.Panel()
        Me.lblVirtualFactorMultiplyer = New System.Windows.Forms.Label()
        Me.btnVirtualFactor = New System.Windows.Forms.Button()
        Me.PrimaryProgress = New System.Windows.Forms.ProgressBar()
        Me.lblReadonlyEntries = New System.Windows.Forms.ProgressBar()
        Me.TotalLabel = New System.Windows.Forms.Label()
        Me.lblDirtyReadonlyAmount = New System.Windows.Forms.Label()
        Me.RateLabel = New System.Windows.Forms.Label()
        Me.FileLabel = New System.Windows.Forms.Label()
        Me.sp5 = New System.Windows.Forms.Panel()
        Me.OptionsButton = New System.Windows.Forms.Button()
        Me.SummaryPage = New System.Windows.Forms.TabPage()
        Me.Reporter = New StatusPanel()
        Me.cmbDestinationCipher = New System.Windows.Forms.ComboBox()
        Me.MainContextMenu.SuspendLayout()
        Me.ListContextMenu.SuspendLayout()
        Me.cmsPartition.SuspendLayout()
        Me.cmsDrive.SuspendLayout()
        Me.cmsImage.SuspendLayout()
        Me.SourceJob.SuspendLayout()
        Me.PrimaryJob.SuspendLayout()
        CType(Me.DetailSplitter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DetailSplitter.Panel1.SuspendLayout()
        Me.DetailSplitter.Panel2.SuspendLayout()
        Me.DetailSplitter.SuspendLayout()
        Me.BackupJob.SuspendLayout()
        CType(Me.MainSplitter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainSplitter.Panel1.SuspendLayout()
        Me.MainSplitter.Panel2.SuspendLayout()
        Me.MainSplitter.SuspendLayout()
        Me.Job.SuspendLayout()
        Me.RecoveryJob.SuspendLayout()
        Me.AuditJob.SuspendLayout()
        Me.tlpCreateDestinationDirectory.SuspendLayout()
        Me.pnlDestinationParameterAndGroup.SuspendLayout()
        Me.tlpDestinationParameterAndGroup.SuspendLayout()
        Me.grpDestinationParameters.SuspendLayout()
        Me.tlpDestinationParameter.SuspendLayout()
        Me.grpDestinationCipher.SuspendLayout()
        Me.grpDestinationContainer.SuspendLayout()
        Me.tlpContainer.SuspendLayout()
        Me.grpDestinationHash.SuspendLayout()
        Me.tlpHash.SuspendLayout()
        Me.grpDestinationSiphonType.SuspendLayout()
        Me.grpDestinationApp.SuspendLayout()
        Me.tlpDestinationApp.SuspendLayout()
        Me.VerifyJob.SuspendLayout()
        Me.Tabs.SuspendLayout()
        Me.LogPage.SuspendLayout()
        Me.TargetJob.SuspendLayout()
        Me.SummaryPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'IconList
        '
        Me.IconList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.IconList.ImageSize = New System.Drawing.Size(16, 16)
        Me.IconList.TransparentColor = System.Drawing.Color.Transparent
        '
        'RefreshTimer
        '
        Me.RefreshTimer.Interval = 5000
        '
        'ContextMenu
        '
        Me.MainContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenMenuItem, Me.SaveMenuItem, Me.toolStripSeparator9, Me.miTransfer, Me.toolStripSeparator8, Me.miDestMountPointEdit})
        Me.MainContextMenu.Name = "cmsMountPoint"
        Me.MainContextMenu.Size = New System.Drawing.Size(268, 104)
        '
        'OpenMenuItem
        '
        Me.OpenMenuItem.Name = "miBrowseMountPoint"
        Me.OpenMenuItem.Size = New System.Drawing.Size(267, 22)
        Me.OpenMenuItem.Text = "Bro&wse to ..."
        '
        'SaveMenuItem
        '
        Me.SaveMenuItem.Name = "miOpenMountPoint"
        Me.SaveMenuItem.Size = New System.Drawing.Size(267, 22)
        Me.SaveMenuItem.Text = "Open in e&xplorer"
        '
        'toolStripSeparator9
        '
        Me.toolStripSeparator9.Name = "toolStripSeparator9"
        Me.toolStripSeparator9.Size = New System.Drawing.Size(264, 6)
        '
        'miTransfer
        '
        Me.miTransfer.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miTransferCancel, Me.miTransferDebugLog})
        Me.miTransfer.Name = "miTransfer"
        Me.miTransfer.Size = New System.Drawing.Size(267, 22)
        Me.miTransfer.Text = "Automated Evacuation"
        '
        'miTransferCancel
        '
        Me.miTransferCancel.Name = "miTransferCancel"
        Me.miTransferCancel.Size = New System.Drawing.Size(203, 22)
        Me.miTransferCancel.Text = "Cancel in Progress Transfer"
        '
        'miTransferDebugLog
        '
        Me.miTransferDebugLog.Name = "miTransferDebugLog"
        Me.miTransferDebugLog.Size = New System.Drawing.Size(203, 22)
        Me.miTransferDebugLog.Text = "Produce Debug Log"
        '
        'toolStripSeparator8
        '
        Me.toolStripSeparator8.Name = "toolStripSeparator8"
        Me.toolStripSeparator8.Size = New System.Drawing.Size(264, 6)
        '
        'miDestMountPointEdit
        '
        Me.miDestMountPointEdit.Name = "miDestMountPointEdit"
        Me.miDestMountPointEdit.Size = New System.Drawing.Size(267, 22)
        Me.miDestMountPointEdit.Text = "Edit"
        '
        'SaveDialog
        '
        Me.SaveDialog.DefaultExt = "xml"
        Me.SaveDialog.Filter = "Pool configuration|*.xml|All files|*"
        Me.SaveDialog.Title = "Select file to save mount point informations"
        '
        'ListContextMenu
        '
        Me.ListContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelectAllMenuItem, Me.DeselectMenuItem, Me.RemoveMenuItem})
        Me.ListContextMenu.Name = "cmsVdev"
        Me.ListContextMenu.Size = New System.Drawing.Size(194, 70)
        '
        'SelectAllMenuItem
        '
        Me.SelectAllMenuItem.Name = "miShowZfsPool"
        Me.SelectAllMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.SelectAllMenuItem.Text = "Show VDEV"
        '
        'DeselectMenuItem
        '
        Me.DeselectMenuItem.Name = "miDisableVdev"
        Me.DeselectMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.DeselectMenuItem.Text = "Disable"
        '
        'RemoveMenuItem
        '
        Me.RemoveMenuItem.Name = "miEnableVdev"
        Me.RemoveMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.RemoveMenuItem.Text = "Enable"
        '
        'UpdateTimer
        '
        Me.UpdateTimer.Interval = 1000
        '
        'SaveImageDialog
        '
        Me.SaveImageDialog.DefaultExt = "dd"
        Me.SaveImageDialog.Filter = "DD files|*.dd|All files|*"
        '
        'cmsPartition
        '
        Me.cmsPartition.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miContainedDrives, Me.miChildrenDetails})
        Me.cmsPartition.Name = "cmsPartition"
        Me.cmsPartition.Size = New System.Drawing.Size(242, 48)
        '
        'miContainedDrives
        '
        Me.miContainedDrives.Name = "miContainedDrives"
        Me.miContainedDrives.Size = New System.Drawing.Size(241, 22)
        Me.miContainedDrives.Text = "Drives in pool"
        '
        'miChildrenDetails
        '
        Me.miChildrenDetails.Name = "miChildrenDetails"
        Me.miChildrenDetails.Size = New System.Drawing.Size(241, 22)
        Me.miChildrenDetails.Text = "Partitions in pool"
        '
        'OpenImageDialog
        '
        Me.OpenImageDialog.DefaultExt = "dd"
        Me.OpenImageDialog.FileName = "*.dd"
        Me.OpenImageDialog.Filter = "DD files|*.dd|All files|*"
        '
        'cmsDrive
        '
        Me.cmsDrive.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miPropertiesDrive, Me.miEditDrive, Me.miCloneDrive})
        Me.cmsDrive.Name = "cmsDrive"
        Me.cmsDrive.Size = New System.Drawing.Size(133, 70)
        '
        'miPropertiesDrive
        '
        Me.miPropertiesDrive.Name = "miPropertiesDrive"
        Me.miPropertiesDrive.Size = New System.Drawing.Size(132, 22)
        Me.miPropertiesDrive.Text = "&Properties"
        '
        'miEditDrive
        '
        Me.miEditDrive.Name = "miEditDrive"
        Me.miEditDrive.Size = New System.Drawing.Size(132, 22)
        Me.miEditDrive.Text = "&Edit"
        '
        'miCloneDrive
        '
        Me.miCloneDrive.Name = "miCloneDrive"
        Me.miCloneDrive.Size = New System.Drawing.Size(132, 22)
        Me.miCloneDrive.Text = "Clone"
        '
        'cmsImage
        '
        Me.cmsImage.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miProperties, Me.miBrowseImageVdev})
        Me.cmsImage.Name = "cmsImage"
        Me.cmsImage.Size = New System.Drawing.Size(212, 48)
        '
        'miProperties
        '
        Me.miProperties.Name = "miProperties"
        Me.miProperties.Size = New System.Drawing.Size(211, 22)
        Me.miProperties.Text = "Properties of selected images"
        '
        'miBrowseImageVdev
        '
        Me.miBrowseImageVdev.Name = "miBrowseImageVdev"
        Me.miBrowseImageVdev.Size = New System.Drawing.Size(211, 22)
        Me.miBrowseImageVdev.Text = "Browse image"
        '
        'SelectImageDialog
        '
        Me.SelectImageDialog.AddExtension = False
        Me.SelectImageDialog.Filter = "All container formats|*.dd|All files|*"
        Me.SelectImageDialog.Title = "Select image"
        '
        'SourceJob
        '
        Me.SourceJob.ColumnCount = 1
        Me.SourceJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SourceJob.Controls.Add(Me.PrimaryJob, 0, 1)
        Me.SourceJob.Controls.Add(Me.DetailSplitter, 0, 0)
        Me.SourceJob.Location = New System.Drawing.Point(12, 54)
        Me.SourceJob.Name = "tlpTop"
        Me.SourceJob.RowCount = 2
        Me.SourceJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SourceJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SourceJob.Size = New System.Drawing.Size(898, 280)
        Me.SourceJob.TabIndex = 1
        Me.SourceJob.Visible = False
        '
        'PrimaryJob
        '
        Me.PrimaryJob.AutoSize = True
        Me.PrimaryJob.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PrimaryJob.ColumnCount = 5
        Me.PrimaryJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrimaryJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrimaryJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrimaryJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrimaryJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.PrimaryJob.Controls.Add(Me.SecondaryLabel, 0, 0)
        Me.PrimaryJob.Controls.Add(Me.MinimizeButton, 0, 1)
        Me.PrimaryJob.Controls.Add(Me.PauseButton, 4, 1)
        Me.PrimaryJob.Controls.Add(Me.CancelActionButton, 3, 1)
        Me.PrimaryJob.Controls.Add(Me.SkipButton, 2, 1)
        Me.PrimaryJob.Controls.Add(Me.DetailsButton, 1, 1)
        Me.PrimaryJob.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrimaryJob.Location = New System.Drawing.Point(3, 189)
        Me.PrimaryJob.Name = "tlpWizard"
        Me.PrimaryJob.RowCount = 2
        Me.PrimaryJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PrimaryJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.PrimaryJob.Size = New System.Drawing.Size(892, 88)
        Me.PrimaryJob.TabIndex = 1
        '
        'SecondaryLabel
        '
        Me.SecondaryLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.SecondaryLabel.AutoSize = True
        Me.PrimaryJob.SetColumnSpan(Me.SecondaryLabel, 5)
        Me.SecondaryLabel.Location = New System.Drawing.Point(403, 10)
        Me.SecondaryLabel.Margin = New System.Windows.Forms.Padding(10)
        Me.SecondaryLabel.Name = "lblWizardPurpose"
        Me.SecondaryLabel.Size = New System.Drawing.Size(85, 13)
        Me.SecondaryLabel.TabIndex = 1
        Me.SecondaryLabel.Text = "Create VDEV Pool"
        '
        'MinimizeButton
        '
        Me.MinimizeButton.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.MinimizeButton.AutoSize = True
        Me.MinimizeButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.MinimizeButton.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.MinimizeButton.Location = New System.Drawing.Point(10, 43)
        Me.MinimizeButton.Margin = New System.Windows.Forms.Padding(10)
        Me.MinimizeButton.MinimumSize = New System.Drawing.Size(10, 35)
        Me.MinimizeButton.Name = "btnWizardNavigateFirst"
        Me.MinimizeButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.MinimizeButton.Size = New System.Drawing.Size(131, 35)
        Me.MinimizeButton.TabIndex = 4
        Me.MinimizeButton.Text = "|<<"
        Me.MinimizeButton.UseVisualStyleBackColor = True
        '
        'PauseButton
        '
        Me.PauseButton.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.PauseButton.AutoSize = True
        Me.PauseButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PauseButton.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.PauseButton.Location = New System.Drawing.Point(738, 43)
        Me.PauseButton.Margin = New System.Windows.Forms.Padding(10)
        Me.PauseButton.MinimumSize = New System.Drawing.Size(10, 35)
        Me.PauseButton.Name = "btnWizardNavigateLast"
        Me.PauseButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.PauseButton.Size = New System.Drawing.Size(144, 35)
        Me.PauseButton.TabIndex = 0
        Me.PauseButton.Text = ">>|"
        Me.PauseButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelActionButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelActionButton.AutoSize = True
        Me.CancelActionButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CancelActionButton.Location = New System.Drawing.Point(608, 43)
        Me.CancelActionButton.Margin = New System.Windows.Forms.Padding(10)
        Me.CancelActionButton.MinimumSize = New System.Drawing.Size(10, 35)
        Me.CancelActionButton.Name = "btnWizardCancel"
        Me.CancelActionButton.Padding = New System.Windows.Forms.Padding(30, 0, 30, 0)
        Me.CancelActionButton.Size = New System.Drawing.Size(110, 35)
        Me.CancelActionButton.TabIndex = 2
        Me.CancelActionButton.Text = "Cancel"
        Me.CancelActionButton.UseVisualStyleBackColor = True
        '
        'SkipButton
        '
        Me.SkipButton.AutoSize = True
        Me.SkipButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.SkipButton.Location = New System.Drawing.Point(468, 43)
        Me.SkipButton.Margin = New System.Windows.Forms.Padding(10)
        Me.SkipButton.MinimumSize = New System.Drawing.Size(10, 35)
        Me.SkipButton.Name = "btnWizardExecute"
        Me.SkipButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.SkipButton.Size = New System.Drawing.Size(120, 35)
        Me.SkipButton.TabIndex = 3
        Me.SkipButton.Text = "Execute"
        Me.SkipButton.UseVisualStyleBackColor = True
        '
        'DetailsButton
        '
        Me.DetailsButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.DetailsButton.AutoSize = True
        Me.DetailsButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.DetailsButton.Location = New System.Drawing.Point(360, 43)
        Me.DetailsButton.Margin = New System.Windows.Forms.Padding(10)
        Me.DetailsButton.MinimumSize = New System.Drawing.Size(10, 35)
        Me.DetailsButton.Name = "btnWizardReset"
        Me.DetailsButton.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.DetailsButton.Size = New System.Drawing.Size(88, 35)
        Me.DetailsButton.TabIndex = 5
        Me.DetailsButton.Text = "Reset"
        Me.DetailsButton.UseVisualStyleBackColor = True
        '
        'DetailSplitter
        '
        Me.DetailSplitter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DetailSplitter.Location = New System.Drawing.Point(3, 3)
        Me.DetailSplitter.Name = "spcWizard"
        Me.DetailSplitter.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'DetailSplitter.Panel1
        '
        Me.DetailSplitter.Panel1.Controls.Add(Me.BackupJob)
        '
        'DetailSplitter.Panel2
        '
        Me.DetailSplitter.Panel2.Controls.Add(Me.MainSplitter)
        Me.DetailSplitter.Size = New System.Drawing.Size(892, 180)
        Me.DetailSplitter.SplitterDistance = 115
        Me.DetailSplitter.TabIndex = 2
        '
        'BackupJob
        '
        Me.BackupJob.ColumnCount = 2
        Me.BackupJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.BackupJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.BackupJob.Controls.Add(Me.DatasetList, 0, 1)
        Me.BackupJob.Controls.Add(Me.CloseButton, 1, 0)
        Me.BackupJob.Controls.Add(Me.HeaderLabel, 0, 0)
        Me.BackupJob.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BackupJob.Location = New System.Drawing.Point(0, 0)
        Me.BackupJob.Name = "tlpTreeTitle"
        Me.BackupJob.RowCount = 2
        Me.BackupJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.BackupJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.BackupJob.Size = New System.Drawing.Size(892, 115)
        Me.BackupJob.TabIndex = 1
        '
        'DatasetList
        '
        Me.DatasetList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.CountColumn, Me.NameColumn, Me.SizeColumn, Me.DateColumn, Me.ProgressColumn, Me.TargetColumn, Me.StatusColumn, Me.ErrorColumn, Me.PathColumn, Me.SelectColumn})
        Me.BackupJob.SetColumnSpan(Me.DatasetList, 2)
        Me.DatasetList.ContextMenuStrip = Me.cmsImage
        Me.DatasetList.Cursor = System.Windows.Forms.Cursors.Default
        Me.DatasetList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DatasetList.FullRowSelect = True
        Me.DatasetList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.DatasetList.HideSelection = False
        Me.DatasetList.Location = New System.Drawing.Point(3, 58)
        Me.DatasetList.Name = "lvPartitions"
        Me.DatasetList.Size = New System.Drawing.Size(886, 54)
        Me.DatasetList.StateImageList = Me.IconList
        Me.DatasetList.TabIndex = 0
        Me.DatasetList.UseCompatibleStateImageBehavior = False
        Me.DatasetList.View = System.Windows.Forms.View.Details
        Me.DatasetList.VirtualMode = True
        '
        'CountColumn
        '
        Me.CountColumn.Text = "Partition"
        '
        'NameColumn
        '
        Me.NameColumn.Text = "Status"
        '
        'SizeColumn
        '
        Me.SizeColumn.Text = "TotalSectors"
        '
        'DateColumn
        '
        Me.DateColumn.Text = "TotalSizeMB"
        '
        'ProgressColumn
        '
        Me.ProgressColumn.Text = "UsedSectors"
        '
        'TargetColumn
        '
        Me.TargetColumn.Text = "UsedSizeMB"
        '
        'StatusColumn
        '
        Me.StatusColumn.Text = "StartSector"
        '
        'ErrorColumn
        '
        Me.ErrorColumn.Text = "FilesystemType"
        '
        'PathColumn
        '
        Me.PathColumn.Text = "DataSource"
        '
        'SelectColumn
        '
        Me.SelectColumn.Text = "PartitionType"
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CloseButton.Location = New System.Drawing.Point(710, 10)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(10)
        Me.CloseButton.Name = "btnExportVirtualZpoolList"
        Me.CloseButton.Size = New System.Drawing.Size(172, 35)
        Me.CloseButton.TabIndex = 1
        Me.CloseButton.Text = "Export virtual zpool list"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'HeaderLabel
        '
        Me.HeaderLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.HeaderLabel.AutoSize = True
        Me.HeaderLabel.Location = New System.Drawing.Point(323, 21)
        Me.HeaderLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.HeaderLabel.Name = "lblTreeTitle"
        Me.HeaderLabel.Size = New System.Drawing.Size(53, 13)
        Me.HeaderLabel.TabIndex = 2
        Me.HeaderLabel.Text = "Tree Title"
        '
        'MainSplitter
        '
        Me.MainSplitter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainSplitter.Location = New System.Drawing.Point(0, 0)
        Me.MainSplitter.Name = "spcTopShadedAct"
        '
        'MainSplitter.Panel1
        '
        Me.MainSplitter.Panel1.Controls.Add(Me.FolderTree)
        '
        'MainSplitter.Panel2
        '
        Me.MainSplitter.Panel2.Controls.Add(Me.ItemList)
        Me.MainSplitter.Size = New System.Drawing.Size(892, 61)
        Me.MainSplitter.SplitterDistance = 297
        Me.MainSplitter.TabIndex = 0
        '
        'FolderTree
        '
        Me.FolderTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FolderTree.HideSelection = False
        Me.FolderTree.Location = New System.Drawing.Point(0, 0)
        Me.FolderTree.Name = "tvTree"
        Me.FolderTree.Size = New System.Drawing.Size(297, 61)
        Me.FolderTree.StateImageList = Me.IconList
        Me.FolderTree.TabIndex = 0
        '
        'ItemList
        '
        Me.ItemList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ItemList.FullRowSelect = True
        Me.ItemList.HideSelection = False
        Me.ItemList.Location = New System.Drawing.Point(0, 0)
        Me.ItemList.Name = "lvActions"
        Me.ItemList.Size = New System.Drawing.Size(591, 61)
        Me.ItemList.TabIndex = 0
        Me.ItemList.UseCompatibleStateImageBehavior = False
        Me.ItemList.View = System.Windows.Forms.View.Details
        '
        'Job
        '
        Me.Job.ColumnCount = 2
        Me.Job.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.Job.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 66.66667!))
        Me.Job.Controls.Add(Me.Session, 1, 0)
        Me.Job.Controls.Add(Me.RecoveryJob, 1, 1)
        Me.Job.Controls.Add(Me.ProgressTracker, 0, 0)
        Me.Job.Location = New System.Drawing.Point(29, 15)
        Me.Job.Name = "tlpCreateZPool"
        Me.Job.RowCount = 2
        Me.Job.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.Job.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.Job.Size = New System.Drawing.Size(563, 240)
        Me.Job.TabIndex = 0
        '
        'Session
        '
        Me.Session.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Session.exz(True)
        Me.Session.eyg(False)
        Me.Session.Location = New System.Drawing.Point(190, 3)
        Me.Session.exu(True)
        Me.Session.Name = "drvNewVdevCandidate"
        Me.Session.exs(False)
        Me.Session.Size = New System.Drawing.Size(370, 173)
        Me.Session.TabIndex = 0
        '
        'RecoveryJob
        '
        Me.RecoveryJob.AutoSize = True
        Me.RecoveryJob.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.RecoveryJob.ColumnCount = 2
        Me.RecoveryJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RecoveryJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.RecoveryJob.Controls.Add(Me.StartButton, 1, 0)
        Me.RecoveryJob.Controls.Add(Me.HelpActionButton, 0, 0)
        Me.RecoveryJob.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RecoveryJob.Location = New System.Drawing.Point(190, 182)
        Me.RecoveryJob.Name = "tlpCreateDestinationContainer"
        Me.RecoveryJob.RowCount = 1
        Me.RecoveryJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.RecoveryJob.Size = New System.Drawing.Size(370, 55)
        Me.RecoveryJob.TabIndex = 4
        '
        'StartButton
        '
        Me.StartButton.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.StartButton.Enabled = False
        Me.StartButton.Location = New System.Drawing.Point(188, 10)
        Me.StartButton.Margin = New System.Windows.Forms.Padding(10)
        Me.StartButton.Name = "btnCreateDestinationContainer"
        Me.StartButton.Size = New System.Drawing.Size(172, 35)
        Me.StartButton.TabIndex = 1
        Me.StartButton.Text = "Create"
        Me.StartButton.UseVisualStyleBackColor = True
        '
        'HelpButton
        '
        Me.HelpActionButton.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.HelpActionButton.Enabled = False
        Me.HelpActionButton.Location = New System.Drawing.Point(10, 10)
        Me.HelpActionButton.Margin = New System.Windows.Forms.Padding(10)
        Me.HelpActionButton.Name = "btnSelectDestinationContainer"
        Me.HelpActionButton.Size = New System.Drawing.Size(158, 34)
        Me.HelpActionButton.TabIndex = 4
        Me.HelpActionButton.Text = "Select"
        Me.HelpActionButton.UseVisualStyleBackColor = True
        '
        'ProgressTracker
        '
        Me.ProgressTracker.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProgressTracker.Location = New System.Drawing.Point(3, 3)
        Me.ProgressTracker.Name = "lblCreateZPool"
        Me.Job.SetRowSpan(Me.ProgressTracker, 2)
        Me.ProgressTracker.Size = New System.Drawing.Size(181, 234)
        Me.ProgressTracker.TabIndex = 2
        '
        'AuditJob
        '
        Me.AuditJob.ColumnCount = 1
        Me.AuditJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.AuditJob.Controls.Add(Me.SummaryLabel, 0, 0)
        Me.AuditJob.Controls.Add(Me.DetailLabel, 0, 5)
        Me.AuditJob.Controls.Add(Me.LogWriter, 0, 4)
        Me.AuditJob.Controls.Add(Me.AbortButton, 0, 3)
        Me.AuditJob.Controls.Add(Me.TotalProgress, 0, 2)
        Me.AuditJob.Controls.Add(Me.StatusText, 0, 1)
        Me.AuditJob.Location = New System.Drawing.Point(24, 118)
        Me.AuditJob.Name = "tlpImportZPool"
        Me.AuditJob.RowCount = 6
        Me.AuditJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AuditJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AuditJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AuditJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AuditJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.AuditJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AuditJob.Size = New System.Drawing.Size(600, 355)
        Me.AuditJob.TabIndex = 3
        Me.AuditJob.Visible = False
        '
        'SummaryLabel
        '
        Me.SummaryLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.SummaryLabel.AutoSize = True
        Me.SummaryLabel.Location = New System.Drawing.Point(247, 5)
        Me.SummaryLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.SummaryLabel.Name = "lblDisksInImportedPool"
        Me.SummaryLabel.Size = New System.Drawing.Size(106, 13)
        Me.SummaryLabel.TabIndex = 1
        Me.SummaryLabel.Text = "partitions in pool:"
        '
        'DetailLabel
        '
        Me.DetailLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.DetailLabel.AutoSize = True
        Me.DetailLabel.Location = New System.Drawing.Point(295, 337)
        Me.DetailLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.DetailLabel.Name = "lblImportedOptions"
        Me.DetailLabel.Size = New System.Drawing.Size(10, 13)
        Me.DetailLabel.TabIndex = 0
        Me.DetailLabel.Text = "-"
        '
        'LogWriter
        '
        Me.LogWriter.AutoSize = True
        Me.LogWriter.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.LogWriter.Dock = System.Windows.Forms.DockStyle.Top
        Me.LogWriter.Location = New System.Drawing.Point(3, 131)
        Me.LogWriter.Name = "lblSpacer2"
        Me.LogWriter.Size = New System.Drawing.Size(594, 3)
        Me.LogWriter.TabIndex = 4
        '
        'AbortButton
        '
        Me.AbortButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.AbortButton.Location = New System.Drawing.Point(214, 91)
        Me.AbortButton.Margin = New System.Windows.Forms.Padding(5)
        Me.AbortButton.Name = "btnImportZpool"
        Me.AbortButton.Size = New System.Drawing.Size(172, 32)
        Me.AbortButton.TabIndex = 3
        Me.AbortButton.Text = "Import"
        Me.AbortButton.UseVisualStyleBackColor = True
        '
        'TotalProgress
        '
        Me.TotalProgress.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.TotalProgress.Location = New System.Drawing.Point(5, 51)
        Me.TotalProgress.Margin = New System.Windows.Forms.Padding(5)
        Me.TotalProgress.Name = "cmbImportedPoolList"
        Me.TotalProgress.Size = New System.Drawing.Size(590, 30)
        Me.TotalProgress.TabIndex = 2
        '
        'StatusText
        '
        Me.StatusText.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.StatusText.AutoSize = True
        Me.StatusText.Location = New System.Drawing.Point(295, 28)
        Me.StatusText.Margin = New System.Windows.Forms.Padding(5)
        Me.StatusText.Name = "lblImportOptions"
        Me.StatusText.Size = New System.Drawing.Size(10, 13)
        Me.StatusText.TabIndex = 5
        Me.StatusText.Text = "-"
        '
        'tlpCreateDestinationDirectory
        '
        Me.tlpCreateDestinationDirectory.ColumnCount = 1
        Me.tlpCreateDestinationDirectory.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlpCreateDestinationDirectory.Controls.Add(Me.lblCreateDestinationDirectory, 0, 0)
        Me.tlpCreateDestinationDirectory.Controls.Add(Me.pnlDestinationParameterAndGroup, 0, 1)
        Me.tlpCreateDestinationDirectory.Controls.Add(Me.btnCreateZpool, 0, 2)
        Me.tlpCreateDestinationDirectory.Location = New System.Drawing.Point(12, 15)
        Me.tlpCreateDestinationDirectory.Name = "tlpCreateDestinationDirectory"
        Me.tlpCreateDestinationDirectory.RowCount = 3
        Me.tlpCreateDestinationDirectory.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpCreateDestinationDirectory.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpCreateDestinationDirectory.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpCreateDestinationDirectory.Size = New System.Drawing.Size(764, 582)
        Me.tlpCreateDestinationDirectory.TabIndex = 4
        Me.tlpCreateDestinationDirectory.Visible = False
        '
        'lblCreateDestinationDirectory
        '
        Me.lblCreateDestinationDirectory.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblCreateDestinationDirectory.AutoSize = True
        Me.lblCreateDestinationDirectory.Location = New System.Drawing.Point(297, 5)
        Me.lblCreateDestinationDirectory.Margin = New System.Windows.Forms.Padding(5)
        Me.lblCreateDestinationDirectory.Name = "lblCreateDestinationDirectory"
        Me.lblCreateDestinationDirectory.Size = New System.Drawing.Size(170, 13)
        Me.lblCreateDestinationDirectory.TabIndex = 1
        Me.lblCreateDestinationDirectory.Text = "Create Destination Directory"
        Me.lblCreateDestinationDirectory.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlDestinationParameterAndGroup
        '
        Me.pnlDestinationParameterAndGroup.AutoScroll = True
        Me.pnlDestinationParameterAndGroup.AutoSize = True
        Me.pnlDestinationParameterAndGroup.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.pnlDestinationParameterAndGroup.Controls.Add(Me.tlpDestinationParameterAndGroup)
        Me.pnlDestinationParameterAndGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDestinationParameterAndGroup.Location = New System.Drawing.Point(3, 26)
        Me.pnlDestinationParameterAndGroup.Name = "pnlDestinationParameterAndGroup"
        Me.pnlDestinationParameterAndGroup.Size = New System.Drawing.Size(758, 498)
        Me.pnlDestinationParameterAndGroup.TabIndex = 5
        '
        'tlpDestinationParameterAndGroup
        '
        Me.tlpDestinationParameterAndGroup.AutoScroll = True
        Me.tlpDestinationParameterAndGroup.AutoSize = True
        Me.tlpDestinationParameterAndGroup.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpDestinationParameterAndGroup.BackColor = System.Drawing.SystemColors.Control
        Me.tlpDestinationParameterAndGroup.ColumnCount = 2
        Me.tlpDestinationParameterAndGroup.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 49.99998!))
        Me.tlpDestinationParameterAndGroup.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.00002!))
        Me.tlpDestinationParameterAndGroup.Controls.Add(Me.grpDestinationParameters, 0, 0)
        Me.tlpDestinationParameterAndGroup.Controls.Add(Me.grpDestinationCipher, 0, 1)
        Me.tlpDestinationParameterAndGroup.Controls.Add(Me.grpDestinationContainer, 0, 2)
        Me.tlpDestinationParameterAndGroup.Controls.Add(Me.grpDestinationHash, 1, 2)
        Me.tlpDestinationParameterAndGroup.Controls.Add(Me.grpDestinationSiphonType, 1, 1)
        Me.tlpDestinationParameterAndGroup.Controls.Add(Me.grpDestinationApp, 1, 0)
        Me.tlpDestinationParameterAndGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.tlpDestinationParameterAndGroup.Location = New System.Drawing.Point(0, 0)
        Me.tlpDestinationParameterAndGroup.Name = "tlpDestinationParameterAndGroup"
        Me.tlpDestinationParameterAndGroup.RowCount = 3
        Me.tlpDestinationParameterAndGroup.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpDestinationParameterAndGroup.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpDestinationParameterAndGroup.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpDestinationParameterAndGroup.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpDestinationParameterAndGroup.Size = New System.Drawing.Size(758, 272)
        Me.tlpDestinationParameterAndGroup.TabIndex = 5
        '
        'grpDestinationParameters
        '
        Me.grpDestinationParameters.AutoSize = True
        Me.grpDestinationParameters.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpDestinationParameters.Controls.Add(Me.tlpDestinationParameter)
        Me.grpDestinationParameters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpDestinationParameters.Location = New System.Drawing.Point(3, 3)
        Me.grpDestinationParameters.Name = "grpDestinationParameters"
        Me.grpDestinationParameters.Size = New System.Drawing.Size(372, 73)
        Me.grpDestinationParameters.TabIndex = 0
        Me.grpDestinationParameters.TabStop = False
        Me.grpDestinationParameters.Text = "Parameters"
        '
        'tlpDestinationParameter
        '
        Me.tlpDestinationParameter.AutoSize = True
        Me.tlpDestinationParameter.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpDestinationParameter.ColumnCount = 1
        Me.tlpDestinationParameter.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpDestinationParameter.Controls.Add(Me.chkAllowDestinationOverwrite, 0, 0)
        Me.tlpDestinationParameter.Controls.Add(Me.chkAllowDestinationErrased, 0, 1)
        Me.tlpDestinationParameter.Dock = System.Windows.Forms.DockStyle.Top
        Me.tlpDestinationParameter.Location = New System.Drawing.Point(3, 16)
        Me.tlpDestinationParameter.Name = "tlpDestinationParameter"
        Me.tlpDestinationParameter.RowCount = 2
        Me.tlpDestinationParameter.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpDestinationParameter.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpDestinationParameter.Size = New System.Drawing.Size(366, 54)
        Me.tlpDestinationParameter.TabIndex = 0
        '
        'chkAllowDestinationOverwrite
        '
        Me.chkAllowDestinationOverwrite.AutoSize = True
        Me.chkAllowDestinationOverwrite.BackColor = System.Drawing.SystemColors.Control
        Me.chkAllowDestinationOverwrite.Checked = True
        Me.chkAllowDestinationOverwrite.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAllowDestinationOverwrite.Location = New System.Drawing.Point(5, 5)
        Me.chkAllowDestinationOverwrite.Margin = New System.Windows.Forms.Padding(5)
        Me.chkAllowDestinationOverwrite.Name = "chkAllowDestinationOverwrite"
        Me.chkAllowDestinationOverwrite.Size = New System.Drawing.Size(97, 17)
        Me.chkAllowDestinationOverwrite.TabIndex = 0
        Me.chkAllowDestinationOverwrite.Text = "Allow overwrite"
        Me.chkAllowDestinationOverwrite.UseVisualStyleBackColor = False
        '
        'chkAllowDestinationErrased
        '
        Me.chkAllowDestinationErrased.AutoSize = True
        Me.chkAllowDestinationErrased.Checked = True
        Me.chkAllowDestinationErrased.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAllowDestinationErrased.Location = New System.Drawing.Point(5, 32)
        Me.chkAllowDestinationErrased.Margin = New System.Windows.Forms.Padding(5)
        Me.chkAllowDestinationErrased.Name = "chkAllowDestinationErrased"
        Me.chkAllowDestinationErrased.Size = New System.Drawing.Size(124, 17)
        Me.chkAllowDestinationErrased.TabIndex = 1
        Me.chkAllowDestinationErrased.Text = "Allow partial creation"
        Me.chkAllowDestinationErrased.UseVisualStyleBackColor = True
        '
        'grpDestinationCipher
        '
        Me.grpDestinationCipher.AutoSize = True
        Me.grpDestinationCipher.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpDestinationCipher.Controls.Add(Me.cmbDestinationCipher)
        Me.grpDestinationCipher.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpDestinationCipher.Location = New System.Drawing.Point(3, 82)
        Me.grpDestinationCipher.Name = "grpDestinationCipher"
        Me.grpDestinationCipher.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.grpDestinationCipher.Size = New System.Drawing.Size(372, 40)
        Me.grpDestinationCipher.TabIndex = 1
        Me.grpDestinationCipher.TabStop = False
        Me.grpDestinationCipher.Text = "Ciphers"
        '
        'grpDestinationContainer
        '
        Me.grpDestinationContainer.AutoSize = True
        Me.grpDestinationContainer.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpDestinationContainer.Controls.Add(Me.tlpContainer)
        Me.grpDestinationContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpDestinationContainer.Location = New System.Drawing.Point(3, 128)
        Me.grpDestinationContainer.Name = "grpDestinationContainer"
        Me.grpDestinationContainer.Size = New System.Drawing.Size(372, 141)
        Me.grpDestinationContainer.TabIndex = 8
        Me.grpDestinationContainer.TabStop = False
        Me.grpDestinationContainer.Text = "Container"
        '
        'tlpContainer
        '
        Me.tlpContainer.ColumnCount = 2
        Me.tlpContainer.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpContainer.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpContainer.Controls.Add(Me.btnSelectContainerFile, 1, 0)
        Me.tlpContainer.Controls.Add(Me.btnCreateContainerFile, 1, 1)
        Me.tlpContainer.Controls.Add(Me.lblContainer, 0, 0)
        Me.tlpContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpContainer.Location = New System.Drawing.Point(3, 16)
        Me.tlpContainer.Name = "tlpContainer"
        Me.tlpContainer.RowCount = 2
        Me.tlpContainer.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpContainer.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpContainer.Size = New System.Drawing.Size(366, 122)
        Me.tlpContainer.TabIndex = 0
        '
        'btnSelectContainerFile
        '
        Me.btnSelectContainerFile.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnSelectContainerFile.AutoSize = True
        Me.btnSelectContainerFile.Location = New System.Drawing.Point(263, 14)
        Me.btnSelectContainerFile.Margin = New System.Windows.Forms.Padding(5)
        Me.btnSelectContainerFile.Name = "btnSelectContainerFile"
        Me.btnSelectContainerFile.Padding = New System.Windows.Forms.Padding(5)
        Me.btnSelectContainerFile.Size = New System.Drawing.Size(87, 33)
        Me.btnSelectContainerFile.TabIndex = 2
        Me.btnSelectContainerFile.Text = "Select"
        Me.btnSelectContainerFile.UseVisualStyleBackColor = True
        '
        'btnCreateContainerFile
        '
        Me.btnCreateContainerFile.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCreateContainerFile.AutoSize = True
        Me.btnCreateContainerFile.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnCreateContainerFile.Enabled = False
        Me.btnCreateContainerFile.Location = New System.Drawing.Point(252, 75)
        Me.btnCreateContainerFile.Margin = New System.Windows.Forms.Padding(5)
        Me.btnCreateContainerFile.Name = "btnCreateContainerFile"
        Me.btnCreateContainerFile.Padding = New System.Windows.Forms.Padding(5)
        Me.btnCreateContainerFile.Size = New System.Drawing.Size(109, 33)
        Me.btnCreateContainerFile.TabIndex = 3
        Me.btnCreateContainerFile.Text = "&Create file"
        Me.btnCreateContainerFile.UseVisualStyleBackColor = True
        '
        'lblContainer
        '
        Me.lblContainer.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblContainer.AutoSize = True
        Me.lblContainer.Location = New System.Drawing.Point(53, 54)
        Me.lblContainer.Name = "lblContainer"
        Me.tlpContainer.SetRowSpan(Me.lblContainer, 2)
        Me.lblContainer.Size = New System.Drawing.Size(140, 13)
        Me.lblContainer.TabIndex = 4
        Me.lblContainer.Text = "N/A: To be used in future:"
        '
        'grpDestinationHash
        '
        Me.grpDestinationHash.AutoSize = True
        Me.grpDestinationHash.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpDestinationHash.Controls.Add(Me.tlpHash)
        Me.grpDestinationHash.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpDestinationHash.Location = New System.Drawing.Point(381, 128)
        Me.grpDestinationHash.Name = "grpDestinationHash"
        Me.grpDestinationHash.Size = New System.Drawing.Size(374, 141)
        Me.grpDestinationHash.TabIndex = 6
        Me.grpDestinationHash.TabStop = False
        Me.grpDestinationHash.Text = "Hashs"
        '
        'tlpHash
        '
        Me.tlpHash.AutoSize = True
        Me.tlpHash.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpHash.ColumnCount = 2
        Me.tlpHash.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpHash.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpHash.Controls.Add(Me.lvHash, 0, 0)
        Me.tlpHash.Controls.Add(Me.btnDestinationAddHash, 1, 0)
        Me.tlpHash.Controls.Add(Me.btnDestinationRemoveHash, 1, 1)
        Me.tlpHash.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpHash.Location = New System.Drawing.Point(3, 16)
        Me.tlpHash.Name = "tlpHash"
        Me.tlpHash.RowCount = 2
        Me.tlpHash.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpHash.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpHash.Size = New System.Drawing.Size(368, 122)
        Me.tlpHash.TabIndex = 0
        '
        'lvHash
        '
        Me.lvHash.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.FirstHashColumn, Me.SecondHashColumn})
        Me.lvHash.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvHash.FullRowSelect = True
        Me.lvHash.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvHash.HideSelection = False
        Me.lvHash.Location = New System.Drawing.Point(3, 3)
        Me.lvHash.Name = "lvHash"
        Me.tlpHash.SetRowSpan(Me.lvHash, 2)
        Me.lvHash.Size = New System.Drawing.Size(277, 116)
        Me.lvHash.TabIndex = 0
        Me.lvHash.UseCompatibleStateImageBehavior = False
        Me.lvHash.View = System.Windows.Forms.View.Details
        '
        'btnDestinationAddHash
        '
        Me.btnDestinationAddHash.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDestinationAddHash.Location = New System.Drawing.Point(288, 53)
        Me.btnDestinationAddHash.Margin = New System.Windows.Forms.Padding(5, 50, 5, 5)
        Me.btnDestinationAddHash.Name = "btnDestinationAddHash"
        Me.btnDestinationAddHash.Size = New System.Drawing.Size(75, 27)
        Me.btnDestinationAddHash.TabIndex = 1
        Me.btnDestinationAddHash.Text = "Add"
        Me.btnDestinationAddHash.UseVisualStyleBackColor = True
        '
        'btnDestinationRemoveHash
        '
        Me.btnDestinationRemoveHash.Enabled = False
        Me.btnDestinationRemoveHash.Location = New System.Drawing.Point(288, 90)
        Me.btnDestinationRemoveHash.Margin = New System.Windows.Forms.Padding(5)
        Me.btnDestinationRemoveHash.Name = "btnDestinationRemoveHash"
        Me.btnDestinationRemoveHash.Size = New System.Drawing.Size(75, 27)
        Me.btnDestinationRemoveHash.TabIndex = 2
        Me.btnDestinationRemoveHash.Text = "Remove"
        Me.btnDestinationRemoveHash.UseVisualStyleBackColor = True
        '
        'grpDestinationSiphonType
        '
        Me.grpDestinationSiphonType.AutoSize = True
        Me.grpDestinationSiphonType.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpDestinationSiphonType.Controls.Add(Me.cmbDestinationSiphonType)
        Me.grpDestinationSiphonType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpDestinationSiphonType.Location = New System.Drawing.Point(381, 82)
        Me.grpDestinationSiphonType.Name = "grpDestinationSiphonType"
        Me.grpDestinationSiphonType.Size = New System.Drawing.Size(374, 40)
        Me.grpDestinationSiphonType.TabIndex = 11
        Me.grpDestinationSiphonType.TabStop = False
        Me.grpDestinationSiphonType.Text = "Type"
        '
        'cmbDestinationSiphonType
        '
        Me.cmbDestinationSiphonType.Dock = System.Windows.Forms.DockStyle.Top
        Me.cmbDestinationSiphonType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDestinationSiphonType.FormattingEnabled = True
        Me.cmbDestinationSiphonType.Items.AddRange(New Object() {"File", "ISCSI (not implemented yet)", "Bluetooth (not implemented yet)", "Wifi (not implemented yet)"})
        Me.cmbDestinationSiphonType.Location = New System.Drawing.Point(3, 16)
        Me.cmbDestinationSiphonType.Name = "cmbDestinationSiphonType"
        Me.cmbDestinationSiphonType.Size = New System.Drawing.Size(368, 21)
        Me.cmbDestinationSiphonType.TabIndex = 10
        '
        'grpDestinationApp
        '
        Me.grpDestinationApp.AutoSize = True
        Me.grpDestinationApp.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpDestinationApp.Controls.Add(Me.tlpDestinationApp)
        Me.grpDestinationApp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpDestinationApp.Location = New System.Drawing.Point(381, 3)
        Me.grpDestinationApp.Name = "grpDestinationApp"
        Me.grpDestinationApp.Size = New System.Drawing.Size(374, 73)
        Me.grpDestinationApp.TabIndex = 12
        Me.grpDestinationApp.TabStop = False
        Me.grpDestinationApp.Text = "Application"
        '
        'tlpDestinationApp
        '
        Me.tlpDestinationApp.AutoSize = True
        Me.tlpDestinationApp.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpDestinationApp.ColumnCount = 1
        Me.tlpDestinationApp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpDestinationApp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpDestinationApp.Controls.Add(Me.chkDestinationUseUserThread, 0, 0)
        Me.tlpDestinationApp.Dock = System.Windows.Forms.DockStyle.Top
        Me.tlpDestinationApp.Location = New System.Drawing.Point(3, 16)
        Me.tlpDestinationApp.Name = "tlpDestinationApp"
        Me.tlpDestinationApp.RowCount = 1
        Me.tlpDestinationApp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpDestinationApp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 27.0!))
        Me.tlpDestinationApp.Size = New System.Drawing.Size(368, 27)
        Me.tlpDestinationApp.TabIndex = 0
        '
        'chkDestinationUseUserThread
        '
        Me.chkDestinationUseUserThread.AutoSize = True
        Me.chkDestinationUseUserThread.Location = New System.Drawing.Point(10, 5)
        Me.chkDestinationUseUserThread.Margin = New System.Windows.Forms.Padding(10, 5, 5, 5)
        Me.chkDestinationUseUserThread.Name = "chkDestinationUseUserThread"
        Me.chkDestinationUseUserThread.Size = New System.Drawing.Size(237, 17)
        Me.chkDestinationUseUserThread.TabIndex = 6
        Me.chkDestinationUseUserThread.Text = "Use (mono core) 1 thread app (slower but safer)"
        Me.chkDestinationUseUserThread.UseVisualStyleBackColor = True
        '
        'btnCreateZpool
        '
        Me.btnCreateZpool.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnCreateZpool.Location = New System.Drawing.Point(582, 537)
        Me.btnCreateZpool.Margin = New System.Windows.Forms.Padding(10)
        Me.btnCreateZpool.Name = "btnCreateZpool"
        Me.btnCreateZpool.Size = New System.Drawing.Size(172, 35)
        Me.btnCreateZpool.TabIndex = 0
        Me.btnCreateZpool.Text = "Create"
        Me.btnCreateZpool.UseVisualStyleBackColor = True
        '
        'VerifyJob
        '
        Me.VerifyJob.ColumnCount = 1
        Me.VerifyJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.VerifyJob.Controls.Add(Me.EtaLabel, 0, 1)
        Me.VerifyJob.Controls.Add(Me.Tabs, 0, 0)
        Me.VerifyJob.Location = New System.Drawing.Point(71, 12)
        Me.VerifyJob.Name = "tlpFileExplorer"
        Me.VerifyJob.RowCount = 2
        Me.VerifyJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.VerifyJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.VerifyJob.Size = New System.Drawing.Size(910, 621)
        Me.VerifyJob.TabIndex = 2
        Me.VerifyJob.Visible = False
        '
        'EtaLabel
        '
        Me.EtaLabel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.EtaLabel.AutoSize = True
        Me.EtaLabel.Location = New System.Drawing.Point(455, 603)
        Me.EtaLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.EtaLabel.Name = "lblFileExplorerStatus"
        Me.EtaLabel.Size = New System.Drawing.Size(0, 13)
        Me.EtaLabel.TabIndex = 18
        '
        'Tabs
        '
        Me.Tabs.Controls.Add(Me.LogPage)
        Me.Tabs.Controls.Add(Me.SummaryPage)
        Me.Tabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tabs.Location = New System.Drawing.Point(3, 3)
        Me.Tabs.Name = "tabAvailableActions"
        Me.Tabs.SelectedIndex = 0
        Me.Tabs.Size = New System.Drawing.Size(904, 592)
        Me.Tabs.TabIndex = 0
        '
        'LogPage
        '
        Me.LogPage.AutoScroll = True
        Me.LogPage.Controls.Add(Me.TargetJob)
        Me.LogPage.Location = New System.Drawing.Point(4, 22)
        Me.LogPage.Name = "tpActionsPool"
        Me.LogPage.Padding = New System.Windows.Forms.Padding(3)
        Me.LogPage.Size = New System.Drawing.Size(896, 566)
        Me.LogPage.TabIndex = 0
        Me.LogPage.Text = "Pool"
        Me.LogPage.UseVisualStyleBackColor = True
        '
        'TargetJob
        '
        Me.TargetJob.AutoSize = True
        Me.TargetJob.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TargetJob.ColumnCount = 3
        Me.TargetJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TargetJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TargetJob.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TargetJob.Controls.Add(Me.StatusLabel, 0, 0)
        Me.TargetJob.Controls.Add(Me.OverallProgress, 1, 0)
        Me.TargetJob.Controls.Add(Me.SpeedLabel, 1, 1)
        Me.TargetJob.Controls.Add(Me.FooterLabel, 0, 3)
        Me.TargetJob.Controls.Add(Me.trbReservedSpace, 1, 3)
        Me.TargetJob.Controls.Add(Me.SizeLabel, 0, 6)
        Me.TargetJob.Controls.Add(Me.FileProgress, 1, 6)
        Me.TargetJob.Controls.Add(Me.TimeLabel, 1, 7)
        Me.TargetJob.Controls.Add(Me.lblReservedAmount, 1, 4)
        Me.TargetJob.Controls.Add(Me.SecondaryProgress, 1, 16)
        Me.TargetJob.Controls.Add(Me.ElapsedLabel, 1, 17)
        Me.TargetJob.Controls.Add(Me.RetryButton, 2, 17)
        Me.TargetJob.Controls.Add(Me.PrimaryLabel, 0, 16)
        Me.TargetJob.Controls.Add(Me.sp1, 0, 2)
        Me.TargetJob.Controls.Add(Me.sp4, 0, 8)
        Me.TargetJob.Controls.Add(Me.sp9, 0, 15)
        Me.TargetJob.Controls.Add(Me.sp2, 0, 5)
        Me.TargetJob.Controls.Add(Me.lblVirtualFactorMultiplyer, 0, 9)
        Me.TargetJob.Controls.Add(Me.btnVirtualFactor, 2, 10)
        Me.TargetJob.Controls.Add(Me.PrimaryProgress, 1, 12)
        Me.TargetJob.Controls.Add(Me.lblReadonlyEntries, 1, 9)
        Me.TargetJob.Controls.Add(Me.TotalLabel, 1, 13)
        Me.TargetJob.Controls.Add(Me.lblDirtyReadonlyAmount, 1, 10)
        Me.TargetJob.Controls.Add(Me.RateLabel, 1, 14)
        Me.TargetJob.Controls.Add(Me.FileLabel, 0, 12)
        Me.TargetJob.Controls.Add(Me.sp5, 0, 11)
        Me.TargetJob.Controls.Add(Me.OptionsButton, 2, 13)
        Me.TargetJob.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TargetJob.Location = New System.Drawing.Point(3, 3)
        Me.TargetJob.Name = "tlpPool"
        Me.TargetJob.RowCount = 19
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 3.0!))
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 3.0!))
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 3.0!))
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 3.0!))
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 3.0!))
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TargetJob.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TargetJob.Size = New System.Drawing.Size(890, 560)
        Me.TargetJob.TabIndex = 0
        '
        'StatusLabel
        '
        Me.StatusLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.Location = New System.Drawing.Point(34, 15)
        Me.StatusLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.StatusLabel.MinimumSize = New System.Drawing.Size(0, 23)
        Me.StatusLabel.Name = "lblUseableSpace"
        Me.TargetJob.SetRowSpan(Me.StatusLabel, 2)
        Me.StatusLabel.Size = New System.Drawing.Size(52, 23)
        Me.StatusLabel.TabIndex = 0
        Me.StatusLabel.Text = "Quota"
        Me.StatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'OverallProgress
        '
        Me.OverallProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TargetJob.SetColumnSpan(Me.OverallProgress, 2)
        Me.OverallProgress.Location = New System.Drawing.Point(126, 5)
        Me.OverallProgress.Margin = New System.Windows.Forms.Padding(5)
        Me.OverallProgress.Maximum = 1000
        Me.OverallProgress.Name = "trbUseableSpace"
        Me.OverallProgress.Size = New System.Drawing.Size(759, 20)
        Me.OverallProgress.TabIndex = 1
        '
        'SpeedLabel
        '
        Me.SpeedLabel.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.SpeedLabel.AutoSize = True
        Me.TargetJob.SetColumnSpan(Me.SpeedLabel, 2)
        Me.SpeedLabel.Location = New System.Drawing.Point(505, 35)
        Me.SpeedLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.SpeedLabel.Name = "lblPoolQuota"
        Me.SpeedLabel.Size = New System.Drawing.Size(0, 13)
        Me.SpeedLabel.TabIndex = 9
        '
        'FooterLabel
        '
        Me.FooterLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.FooterLabel.AutoSize = True
        Me.FooterLabel.Location = New System.Drawing.Point(25, 76)
        Me.FooterLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.FooterLabel.Name = "lblReservedSpace"
        Me.TargetJob.SetRowSpan(Me.FooterLabel, 2)
        Me.FooterLabel.Size = New System.Drawing.Size(70, 13)
        Me.FooterLabel.TabIndex = 20
        Me.FooterLabel.Text = "reserved"
        '
        'trbReservedSpace
        '
        Me.trbReservedSpace.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TargetJob.SetColumnSpan(Me.trbReservedSpace, 2)
        Me.trbReservedSpace.Location = New System.Drawing.Point(126, 61)
        Me.trbReservedSpace.Margin = New System.Windows.Forms.Padding(5)
        Me.trbReservedSpace.Name = "trbReservedSpace"
        Me.trbReservedSpace.Size = New System.Drawing.Size(759, 20)
        Me.trbReservedSpace.TabIndex = 21
        '
        'SizeLabel
        '
        Me.SizeLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.SizeLabel.AutoSize = True
        Me.SizeLabel.Location = New System.Drawing.Point(13, 127)
        Me.SizeLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.SizeLabel.MinimumSize = New System.Drawing.Size(0, 23)
        Me.SizeLabel.Name = "lblLoanDevicie"
        Me.TargetJob.SetRowSpan(Me.SizeLabel, 2)
        Me.SizeLabel.Size = New System.Drawing.Size(95, 23)
        Me.SizeLabel.TabIndex = 3
        Me.SizeLabel.Text = "Loan devicie"
        Me.SizeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FileProgress
        '
        Me.FileProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TargetJob.SetColumnSpan(Me.FileProgress, 2)
        Me.FileProgress.Location = New System.Drawing.Point(126, 117)
        Me.FileProgress.Margin = New System.Windows.Forms.Padding(5)
        Me.FileProgress.Maximum = 1000
        Me.FileProgress.Name = "trbLoanAmount"
        Me.FileProgress.Size = New System.Drawing.Size(759, 20)
        Me.FileProgress.TabIndex = 6
        '
        'TimeLabel
        '
        Me.TimeLabel.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.TimeLabel.AutoSize = True
        Me.TargetJob.SetColumnSpan(Me.TimeLabel, 2)
        Me.TimeLabel.Location = New System.Drawing.Point(505, 147)
        Me.TimeLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.TimeLabel.Name = "lblLoanAmount"
        Me.TimeLabel.Size = New System.Drawing.Size(0, 13)
        Me.TimeLabel.TabIndex = 10
        '
        'lblReservedAmount
        '
        Me.lblReservedAmount.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblReservedAmount.AutoSize = True
        Me.TargetJob.SetColumnSpan(Me.lblReservedAmount, 2)
        Me.lblReservedAmount.Location = New System.Drawing.Point(505, 91)
        Me.lblReservedAmount.Margin = New System.Windows.Forms.Padding(5)
        Me.lblReservedAmount.Name = "lblReservedAmount"
        Me.lblReservedAmount.Size = New System.Drawing.Size(0, 13)
        Me.lblReservedAmount.TabIndex = 22
        '
        'SecondaryProgress
        '
        Me.SecondaryProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TargetJob.SetColumnSpan(Me.SecondaryProgress, 2)
        Me.SecondaryProgress.Location = New System.Drawing.Point(126, 326)
        Me.SecondaryProgress.Margin = New System.Windows.Forms.Padding(5)
        Me.SecondaryProgress.Maximum = 1000
        Me.SecondaryProgress.Name = "trbDiskUsage"
        Me.SecondaryProgress.Size = New System.Drawing.Size(759, 20)
        Me.SecondaryProgress.TabIndex = 8
        '
        'ElapsedLabel
        '
        Me.ElapsedLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ElapsedLabel.AutoSize = True
        Me.ElapsedLabel.Location = New System.Drawing.Point(458, 365)
        Me.ElapsedLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.ElapsedLabel.Name = "lblDiskUsached"
        Me.ElapsedLabel.Size = New System.Drawing.Size(0, 13)
        Me.ElapsedLabel.TabIndex = 19
        '
        'RetryButton
        '
        Me.RetryButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.RetryButton.AutoSize = True
        Me.RetryButton.Enabled = False
        Me.RetryButton.Location = New System.Drawing.Point(801, 356)
        Me.RetryButton.Margin = New System.Windows.Forms.Padding(5)
        Me.RetryButton.Name = "btnReliseMountedSource"
        Me.RetryButton.Size = New System.Drawing.Size(84, 31)
        Me.RetryButton.TabIndex = 13
        Me.RetryButton.Text = "Release"
        Me.RetryButton.UseVisualStyleBackColor = True
        '
        'PrimaryLabel
        '
        Me.PrimaryLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.PrimaryLabel.AutoSize = True
        Me.PrimaryLabel.Location = New System.Drawing.Point(5, 345)
        Me.PrimaryLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.PrimaryLabel.MinimumSize = New System.Drawing.Size(0, 23)
        Me.PrimaryLabel.Name = "lblDiskUsage"
        Me.TargetJob.SetRowSpan(Me.PrimaryLabel, 2)
        Me.PrimaryLabel.Size = New System.Drawing.Size(111, 23)
        Me.PrimaryLabel.TabIndex = 5
        Me.PrimaryLabel.Text = "Disk usage"
        Me.PrimaryLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'sp1
        '
        Me.sp1.BackColor = System.Drawing.Color.Silver
        Me.TargetJob.SetColumnSpan(Me.sp1, 3)
        Me.sp1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sp1.Location = New System.Drawing.Point(0, 53)
        Me.sp1.Margin = New System.Windows.Forms.Padding(0)
        Me.sp1.Name = "sp1"
        Me.sp1.Size = New System.Drawing.Size(890, 3)
        Me.sp1.TabIndex = 27
        '
        'sp4
        '
        Me.sp4.BackColor = System.Drawing.Color.Silver
        Me.TargetJob.SetColumnSpan(Me.sp4, 3)
        Me.sp4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sp4.Location = New System.Drawing.Point(0, 165)
        Me.sp4.Margin = New System.Windows.Forms.Padding(0)
        Me.sp4.Name = "sp4"
        Me.sp4.Size = New System.Drawing.Size(890, 3)
        Me.sp4.TabIndex = 28
        '
        'sp9
        '
        Me.sp9.BackColor = System.Drawing.Color.Silver
        Me.TargetJob.SetColumnSpan(Me.sp9, 3)
        Me.sp9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sp9.Location = New System.Drawing.Point(0, 318)
        Me.sp9.Margin = New System.Windows.Forms.Padding(0)
        Me.sp9.Name = "sp9"
        Me.sp9.Size = New System.Drawing.Size(890, 3)
        Me.sp9.TabIndex = 30
        '
        'sp2
        '
        Me.sp2.BackColor = System.Drawing.Color.Silver
        Me.TargetJob.SetColumnSpan(Me.sp2, 3)
        Me.sp2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sp2.Location = New System.Drawing.Point(0, 109)
        Me.sp2.Margin = New System.Windows.Forms.Padding(0)
        Me.sp2.Name = "sp2"
        Me.sp2.Size = New System.Drawing.Size(890, 3)
        Me.sp2.TabIndex = 31
        '
        'lblVirtualFactorMultiplyer
        '
        Me.lblVirtualFactorMultiplyer.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblVirtualFactorMultiplyer.AutoSize = True
        Me.lblVirtualFactorMultiplyer.Location = New System.Drawing.Point(5, 197)
        Me.lblVirtualFactorMultiplyer.Margin = New System.Windows.Forms.Padding(5)
        Me.lblVirtualFactorMultiplyer.Name = "lblVirtualFactorMultiplyer"
        Me.TargetJob.SetRowSpan(Me.lblVirtualFactorMultiplyer, 2)
        Me.lblVirtualFactorMultiplyer.Size = New System.Drawing.Size(110, 13)
        Me.lblVirtualFactorMultiplyer.TabIndex = 25
        Me.lblVirtualFactorMultiplyer.Text = "Virtual Factor (1:x)"
        '
        'btnVirtualFactor
        '
        Me.btnVirtualFactor.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnVirtualFactor.AutoSize = True
        Me.btnVirtualFactor.Location = New System.Drawing.Point(801, 203)
        Me.btnVirtualFactor.Margin = New System.Windows.Forms.Padding(5)
        Me.btnVirtualFactor.Name = "btnVirtualFactor"
        Me.btnVirtualFactor.Size = New System.Drawing.Size(84, 31)
        Me.btnVirtualFactor.TabIndex = 26
        Me.btnVirtualFactor.Text = "Release"
        Me.btnVirtualFactor.UseVisualStyleBackColor = True
        '
        'PrimaryProgress
        '
        Me.PrimaryProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TargetJob.SetColumnSpan(Me.PrimaryProgress, 2)
        Me.PrimaryProgress.Location = New System.Drawing.Point(126, 247)
        Me.PrimaryProgress.Margin = New System.Windows.Forms.Padding(5)
        Me.PrimaryProgress.Maximum = 1000
        Me.PrimaryProgress.Name = "trbVirtualFactor"
        Me.PrimaryProgress.Size = New System.Drawing.Size(759, 20)
        Me.PrimaryProgress.TabIndex = 7
        '
        'lblReadonlyEntries
        '
        Me.lblReadonlyEntries.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TargetJob.SetColumnSpan(Me.lblReadonlyEntries, 2)
        Me.lblReadonlyEntries.Location = New System.Drawing.Point(126, 173)
        Me.lblReadonlyEntries.Margin = New System.Windows.Forms.Padding(5)
        Me.lblReadonlyEntries.Name = "lblReadonlyEntries"
        Me.lblReadonlyEntries.Size = New System.Drawing.Size(759, 20)
        Me.lblReadonlyEntries.TabIndex = 24
        '
        'TotalLabel
        '
        Me.TotalLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.TotalLabel.AutoSize = True
        Me.TotalLabel.Location = New System.Drawing.Point(458, 277)
        Me.TotalLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.TotalLabel.Name = "lblVirtualSize"
        Me.TotalLabel.Size = New System.Drawing.Size(0, 13)
        Me.TotalLabel.TabIndex = 15
        '
        'lblDirtyReadonlyAmount
        '
        Me.lblDirtyReadonlyAmount.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblDirtyReadonlyAmount.AutoSize = True
        Me.lblDirtyReadonlyAmount.Location = New System.Drawing.Point(458, 212)
        Me.lblDirtyReadonlyAmount.Margin = New System.Windows.Forms.Padding(5)
        Me.lblDirtyReadonlyAmount.Name = "lblDirtyReadonlyAmount"
        Me.lblDirtyReadonlyAmount.Size = New System.Drawing.Size(0, 13)
        Me.lblDirtyReadonlyAmount.TabIndex = 23
        '
        'RateLabel
        '
        Me.RateLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.RateLabel.AutoSize = True
        Me.RateLabel.Location = New System.Drawing.Point(458, 300)
        Me.RateLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.RateLabel.Name = "lblSparseSize"
        Me.RateLabel.Size = New System.Drawing.Size(0, 13)
        Me.RateLabel.TabIndex = 16
        '
        'FileLabel
        '
        Me.FileLabel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.FileLabel.AutoSize = True
        Me.FileLabel.Location = New System.Drawing.Point(13, 268)
        Me.FileLabel.Margin = New System.Windows.Forms.Padding(5)
        Me.FileLabel.MinimumSize = New System.Drawing.Size(0, 23)
        Me.FileLabel.Name = "lblVirtualSizeDiv"
        Me.TargetJob.SetRowSpan(Me.FileLabel, 3)
        Me.FileLabel.Size = New System.Drawing.Size(95, 23)
        Me.FileLabel.TabIndex = 4
        Me.FileLabel.Text = "Virtual size(mult)"
        Me.FileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'sp5
        '
        Me.sp5.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sp5.BackColor = System.Drawing.Color.Silver
        Me.TargetJob.SetColumnSpan(Me.sp5, 3)
        Me.sp5.Location = New System.Drawing.Point(0, 239)
        Me.sp5.Margin = New System.Windows.Forms.Padding(0)
        Me.sp5.Name = "sp5"
        Me.sp5.Size = New System.Drawing.Size(890, 3)
        Me.sp5.TabIndex = 29
        '
        'OptionsButton
        '
        Me.OptionsButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OptionsButton.AutoSize = True
        Me.OptionsButton.Location = New System.Drawing.Point(801, 279)
        Me.OptionsButton.Margin = New System.Windows.Forms.Padding(5)
        Me.OptionsButton.Name = "btnSparseSize"
        Me.TargetJob.SetRowSpan(Me.OptionsButton, 2)
        Me.OptionsButton.Size = New System.Drawing.Size(84, 31)
        Me.OptionsButton.TabIndex = 17
        Me.OptionsButton.Text = "Release"
        Me.OptionsButton.UseVisualStyleBackColor = True
        '
        'SummaryPage
        '
        Me.SummaryPage.AutoScroll = True
        Me.SummaryPage.Controls.Add(Me.Reporter)
        Me.SummaryPage.Location = New System.Drawing.Point(4, 22)
        Me.SummaryPage.Name = "tpActionsSelectedVdevRootDataset"
        Me.SummaryPage.Padding = New System.Windows.Forms.Padding(3)
        Me.SummaryPage.Size = New System.Drawing.Size(896, 566)
        Me.SummaryPage.TabIndex = 1
        Me.SummaryPage.Text = "Root Dataset"
        Me.SummaryPage.UseVisualStyleBackColor = True
        '
        'Reporter
        '
        Me.Reporter.AutoSize = True
        Me.Reporter.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Reporter.Dock = System.Windows.Forms.DockStyle.Top
        Me.Reporter.Location = New System.Drawing.Point(3, 3)
        Me.Reporter.MinimumSize = New System.Drawing.Size(100, 20)
        Me.Reporter.Name = "tlpPoolRootDataset"
        Me.Reporter.Size = New System.Drawing.Size(890, 20)
        Me.Reporter.TabIndex = 0
        '
        'cmbDestinationCipher
        '
        Me.cmbDestinationCipher.Dock = System.Windows.Forms.DockStyle.Top
        Me.cmbDestinationCipher.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDestinationCipher.FormattingEnabled = True
        Me.cmbDestinationCipher.Items.AddRange(New Object() {"Compress", "AES-256"})
        Me.cmbDestinationCipher.Location = New System.Drawing.Point(3, 16)
        Me.cmbDestinationCipher.Name = "cmbDestinationCipher"
        Me.cmbDestinationCipher.Size = New System.Drawing.Size(366, 21)
        Me.cmbDestinationCipher.TabIndex = 1
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(864, 541)
        Me.Controls.Add(Me.tlpCreateDestinationDirectory)
        Me.Controls.Add(Me.SourceJob)
        Me.Controls.Add(Me.Job)
        Me.Controls.Add(Me.AuditJob)
        Me.Controls.Add(Me.VerifyJob)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MainForm"
        Me.MainContextMenu.ResumeLayout(False)
        Me.ListContextMenu.ResumeLayout(False)
        Me.cmsPartition.ResumeLayout(False)
        Me.cmsDrive.ResumeLayout(False)
        Me.cmsImage.ResumeLayout(False)
        Me.SourceJob.ResumeLayout(False)
        Me.SourceJob.PerformLayout()
        Me.PrimaryJob.ResumeLayout(False)
        Me.PrimaryJob.PerformLayout()
        Me.DetailSplitter.Panel1.ResumeLayout(False)
        Me.DetailSplitter.Panel2.ResumeLayout(False)
        CType(Me.DetailSplitter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DetailSplitter.ResumeLayout(False)
        Me.BackupJob.ResumeLayout(False)
        Me.BackupJob.PerformLayout()
        Me.MainSplitter.Panel1.ResumeLayout(False)
        Me.MainSplitter.Panel2.ResumeLayout(False)
        CType(Me.MainSplitter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainSplitter.ResumeLayout(False)
        Me.Job.ResumeLayout(False)
        Me.Job.PerformLayout()
        Me.RecoveryJob.ResumeLayout(False)
        Me.AuditJob.ResumeLayout(False)
        Me.AuditJob.PerformLayout()
        Me.tlpCreateDestinationDirectory.ResumeLayout(False)
        Me.tlpCreateDestinationDirectory.PerformLayout()
        Me.pnlDestinationParameterAndGroup.ResumeLayout(False)
        Me.pnlDestinationParameterAndGroup.PerformLayout()
        Me.tlpDestinationParameterAndGroup.ResumeLayout(False)
        Me.tlpDestinationParameterAndGroup.PerformLayout()
        Me.grpDestinationParameters.ResumeLayout(False)
        Me.grpDestinationParameters.PerformLayout()
        Me.tlpDestinationParameter.ResumeLayout(False)
        Me.tlpDestinationParameter.PerformLayout()
        Me.grpDestinationCipher.ResumeLayout(False)
        Me.grpDestinationContainer.ResumeLayout(False)
        Me.tlpContainer.ResumeLayout(False)
        Me.tlpContainer.PerformLayout()
        Me.grpDestinationHash.ResumeLayout(False)
        Me.grpDestinationHash.PerformLayout()
        Me.tlpHash.ResumeLayout(False)
        Me.grpDestinationSiphonType.ResumeLayout(False)
        Me.grpDestinationApp.ResumeLayout(False)
        Me.grpDestinationApp.PerformLayout()
        Me.tlpDestinationApp.ResumeLayout(False)
        Me.tlpDestinationApp.PerformLayout()
        Me.VerifyJob.ResumeLayout(False)
        Me.VerifyJob.PerformLayout()
        Me.Tabs.ResumeLayout(False)
        Me.LogPage.ResumeLayout(False)
        Me.LogPage.PerformLayout()
        Me.TargetJob.ResumeLayout(False)
        Me.TargetJob.PerformLayout()
        Me.SummaryPage.ResumeLayout(False)
        Me.SummaryPage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
