namespace SimpleCoverSheet
{
	partial class MainForm
	{
		private System.ComponentModel.IContainer components = null;

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
			this.tscMain = new System.Windows.Forms.ToolStripContainer();
			this.splitContainer1 = new System.Windows.Forms.SplitContainer();
			this.pnlProperties = new System.Windows.Forms.Panel();
			this.pgProperties = new System.Windows.Forms.PropertyGrid();
			this.cboControls = new System.Windows.Forms.ComboBox();
			this.pnlNavigation = new System.Windows.Forms.Panel();
			this.tsMain = new System.Windows.Forms.ToolStrip();
			this.tbtnInsertBarcode = new System.Windows.Forms.ToolStripButton();
			this.tbtnInsertLabel = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
			this.tbtnDesignMode = new System.Windows.Forms.ToolStripButton();
			this.tbtnUserMode = new System.Windows.Forms.ToolStripButton();
			this.tsOpenSave = new System.Windows.Forms.ToolStrip();
			this.tbtnNew = new System.Windows.Forms.ToolStripButton();
			this.tbtnOpen = new System.Windows.Forms.ToolStripButton();
			this.tbtnSave = new System.Windows.Forms.ToolStripButton();
			this.tbtnPrint = new System.Windows.Forms.ToolStripButton();
			this.tbtnIndexFile = new System.Windows.Forms.ToolStripButton();
			this.tbtnSavePdf = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			this.tbtnCutToolStripButton = new System.Windows.Forms.ToolStripButton();
			this.tbtnCopyToolStripButton = new System.Windows.Forms.ToolStripButton();
			this.tbtnPasteToolStripButton = new System.Windows.Forms.ToolStripButton();
			this.tbtnDelete = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator12 = new System.Windows.Forms.ToolStripSeparator();
			this.tbtnHelp = new System.Windows.Forms.ToolStripButton();
			this.tsFormat = new System.Windows.Forms.ToolStrip();
			this.tbtnBringToFront = new System.Windows.Forms.ToolStripButton();
			this.tbtnSendToBack = new System.Windows.Forms.ToolStripButton();
			this.tbtnAlignHorizontal = new System.Windows.Forms.ToolStripButton();
			this.tbtnAlignVertical = new System.Windows.Forms.ToolStripButton();
			this.tbtnAlignTop = new System.Windows.Forms.ToolStripButton();
			this.tbtnAlignLeft = new System.Windows.Forms.ToolStripButton();
			this.tbtnAlignRight = new System.Windows.Forms.ToolStripButton();
			this.tbtnAlignBottom = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator11 = new System.Windows.Forms.ToolStripSeparator();
			this.tsmiCutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiCopyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiPasteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiSelectAllToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripSeparator13 = new System.Windows.Forms.ToolStripSeparator();
			this.tsmiEditToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiDelete = new System.Windows.Forms.ToolStripMenuItem();
			this.msMainMenu = new System.Windows.Forms.MenuStrip();
			this.fileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiNew = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiOpen = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiSave = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiSaveAs = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiSaveAsPdf = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiFirstSplitter = new System.Windows.Forms.ToolStripSeparator();
			this.tsmiPrint = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiSecondSplitter = new System.Windows.Forms.ToolStripSeparator();
			this.tsmiClose = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiThirdSplitter = new System.Windows.Forms.ToolStripSeparator();
			this.tsmiExit = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiInsert = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiInsertBarcode = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiInsertLabel = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiMode = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiDesignMode = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiUserMode = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiOptions = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiOptionsLanguage = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiOptionsLanguageEnglish = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiOptionsLanguageRussian = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiTools = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiTemplatesManager = new System.Windows.Forms.ToolStripMenuItem();
			this.fillOrderToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.oneRecordPerElementToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.oneRecordPerPageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.manualToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.designPasswordToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiHelp = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiManual = new System.Windows.Forms.ToolStripMenuItem();
			this.templateManagerToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem4 = new System.Windows.Forms.ToolStripSeparator();
			this.tsmiLicense = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem5 = new System.Windows.Forms.ToolStripSeparator();
			this.tsmiAbout = new System.Windows.Forms.ToolStripMenuItem();
			this.iiMainMenuImages = new System.Windows.Forms.ImageList(this.components);
			this.cmsContextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.cutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiCopy = new System.Windows.Forms.ToolStripMenuItem();
			this.pasteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.tsmiIndexFile = new System.Windows.Forms.ToolStripMenuItem();
			this.tscMain.ContentPanel.SuspendLayout();
			this.tscMain.TopToolStripPanel.SuspendLayout();
			this.tscMain.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
			this.splitContainer1.Panel2.SuspendLayout();
			this.splitContainer1.SuspendLayout();
			this.pnlProperties.SuspendLayout();
			this.tsMain.SuspendLayout();
			this.tsOpenSave.SuspendLayout();
			this.tsFormat.SuspendLayout();
			this.msMainMenu.SuspendLayout();
			this.cmsContextMenu.SuspendLayout();
			this.SuspendLayout();
			// 
			// tscMain
			// 
			// 
			// tscMain.ContentPanel
			// 
			this.tscMain.ContentPanel.Controls.Add(this.splitContainer1);
			resources.ApplyResources(this.tscMain.ContentPanel, "tscMain.ContentPanel");
			resources.ApplyResources(this.tscMain, "tscMain");
			// 
			// tscMain.LeftToolStripPanel
			// 
			this.tscMain.LeftToolStripPanel.Click += new System.EventHandler(this.tscMain_LeftToolStripPanel_Click);
			this.tscMain.Name = "tscMain";
			// 
			// tscMain.TopToolStripPanel
			// 
			this.tscMain.TopToolStripPanel.Controls.Add(this.tsMain);
			this.tscMain.TopToolStripPanel.Controls.Add(this.tsFormat);
			this.tscMain.TopToolStripPanel.Controls.Add(this.tsOpenSave);
			// 
			// splitContainer1
			// 
			this.splitContainer1.BackColor = System.Drawing.SystemColors.Control;
			resources.ApplyResources(this.splitContainer1, "splitContainer1");
			this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
			this.splitContainer1.Name = "splitContainer1";
			// 
			// splitContainer1.Panel1
			// 
			this.splitContainer1.Panel1.BackColor = System.Drawing.Color.FromArgb(144, 153, 174);
			// 
			// splitContainer1.Panel2
			// 
			this.splitContainer1.Panel2.Controls.Add(this.pnlProperties);
			this.splitContainer1.Panel2.Controls.Add(this.pnlNavigation);
			this.splitContainer1.SplitterMoved += new System.Windows.Forms.SplitterEventHandler(this.splitContainer1_SplitterMoved);
			// 
			// pnlProperties
			// 
			this.pnlProperties.BackColor = System.Drawing.SystemColors.Control;
			this.pnlProperties.Controls.Add(this.pgProperties);
			this.pnlProperties.Controls.Add(this.cboControls);
			resources.ApplyResources(this.pnlProperties, "pnlProperties");
			this.pnlProperties.Name = "pnlProperties";
			// 
			// pgProperties
			// 
			resources.ApplyResources(this.pgProperties, "pgProperties");
			this.pgProperties.Name = "pgProperties";
			// 
			// cboControls
			// 
			resources.ApplyResources(this.cboControls, "cboControls");
			this.cboControls.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cboControls.FormattingEnabled = true;
			this.cboControls.Name = "cboControls";
			// 
			// pnlNavigation
			// 
			resources.ApplyResources(this.pnlNavigation, "pnlNavigation");
			this.pnlNavigation.Name = "pnlNavigation";
			// 
			// tsMain
			// 
			resources.ApplyResources(this.tsMain, "tsMain");
			this.tsMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tbtnInsertBarcode,
			this.tbtnInsertLabel,
			this.toolStripSeparator4,
			this.tbtnDesignMode,
			this.tbtnUserMode});
			this.tsMain.Name = "tsMain";
			this.tsMain.Click += new System.EventHandler(this.tsMain_Click);
			// 
			// tbtnInsertBarcode
			// 
			this.tbtnInsertBarcode.CheckOnClick = true;
			this.tbtnInsertBarcode.Image = global::SimpleCoverSheet.Properties.Resources.BarCode;
			resources.ApplyResources(this.tbtnInsertBarcode, "tbtnInsertBarcode");
			this.tbtnInsertBarcode.Name = "tbtnInsertBarcode";
			this.tbtnInsertBarcode.Click += new System.EventHandler(this.tbtnInsertBarcode_Click);
			// 
			// tbtnInsertLabel
			// 
			this.tbtnInsertLabel.CheckOnClick = true;
			this.tbtnInsertLabel.Image = global::SimpleCoverSheet.Properties.Resources.Label;
			resources.ApplyResources(this.tbtnInsertLabel, "tbtnInsertLabel");
			this.tbtnInsertLabel.Name = "tbtnInsertLabel";
			this.tbtnInsertLabel.Click += new System.EventHandler(this.tbtnInsertLabel_Click);
			// 
			// toolStripSeparator4
			// 
			this.toolStripSeparator4.Name = "toolStripSeparator4";
			resources.ApplyResources(this.toolStripSeparator4, "toolStripSeparator4");
			// 
			// tbtnDesignMode
			// 
			this.tbtnDesignMode.Checked = true;
			this.tbtnDesignMode.CheckState = System.Windows.Forms.CheckState.Checked;
			this.tbtnDesignMode.Image = global::SimpleCoverSheet.Properties.Resources.clipboard_paste_image;
			resources.ApplyResources(this.tbtnDesignMode, "tbtnDesignMode");
			this.tbtnDesignMode.Name = "tbtnDesignMode";
			this.tbtnDesignMode.Click += new System.EventHandler(this.DesignMode_Click);
			// 
			// tbtnUserMode
			// 
			this.tbtnUserMode.Image = global::SimpleCoverSheet.Properties.Resources.Users;
			resources.ApplyResources(this.tbtnUserMode, "tbtnUserMode");
			this.tbtnUserMode.Name = "tbtnUserMode";
			this.tbtnUserMode.Click += new System.EventHandler(this.UserMode_Click);
			// 
			// tsOpenSave
			// 
			resources.ApplyResources(this.tsOpenSave, "tsOpenSave");
			this.tsOpenSave.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tbtnNew,
			this.tbtnOpen,
			this.tbtnSave,
			this.tbtnPrint,
			this.tbtnIndexFile,
			this.tbtnSavePdf,
			this.toolStripSeparator2,
			this.tbtnCutToolStripButton,
			this.tbtnCopyToolStripButton,
			this.tbtnPasteToolStripButton,
			this.tbtnDelete,
			this.toolStripSeparator12,
			this.tbtnHelp});
			this.tsOpenSave.Name = "tsOpenSave";
			this.tsOpenSave.Click += new System.EventHandler(this.tsOpenSave_Click);
			// 
			// tbtnNew
			// 
			this.tbtnNew.Image = global::SimpleCoverSheet.Properties.Resources.New;
			resources.ApplyResources(this.tbtnNew, "tbtnNew");
			this.tbtnNew.Name = "tbtnNew";
			this.tbtnNew.Click += new System.EventHandler(this.tbtnNew_Click);
			// 
			// tbtnOpen
			// 
			this.tbtnOpen.Image = global::SimpleCoverSheet.Properties.Resources.Open;
			resources.ApplyResources(this.tbtnOpen, "tbtnOpen");
			this.tbtnOpen.Name = "tbtnOpen";
			this.tbtnOpen.Click += new System.EventHandler(this.tbtnOpenFromFile_Click);
			// 
			// tbtnSave
			// 
			this.tbtnSave.Image = global::SimpleCoverSheet.Properties.Resources.Save;
			resources.ApplyResources(this.tbtnSave, "tbtnSave");
			this.tbtnSave.Name = "tbtnSave";
			this.tbtnSave.Click += new System.EventHandler(this.toFileToolStripMenuItem_Click);
			// 
			// tbtnPrint
			// 
			this.tbtnPrint.Image = global::SimpleCoverSheet.Properties.Resources.Print;
			resources.ApplyResources(this.tbtnPrint, "tbtnPrint");
			this.tbtnPrint.Name = "tbtnPrint";
			this.tbtnPrint.Click += new System.EventHandler(this.PrintClick);
			// 
			// tbtnIndexFile
			// 
			this.tbtnIndexFile.Image = global::SimpleCoverSheet.Properties.Resources.AddFile_16x16;
			resources.ApplyResources(this.tbtnIndexFile, "tbtnIndexFile");
			this.tbtnIndexFile.Name = "tbtnIndexFile";
			this.tbtnIndexFile.Click += new System.EventHandler(this.IndexFile);
			// 
			// tbtnSavePdf
			// 
			this.tbtnSavePdf.Image = global::SimpleCoverSheet.Properties.Resources.file_extension_pdf;
			resources.ApplyResources(this.tbtnSavePdf, "tbtnSavePdf");
			this.tbtnSavePdf.Name = "tbtnSavePdf";
			this.tbtnSavePdf.Click += new System.EventHandler(this.SaveAsPDF);
			// 
			// toolStripSeparator2
			// 
			this.toolStripSeparator2.Name = "toolStripSeparator2";
			resources.ApplyResources(this.toolStripSeparator2, "toolStripSeparator2");
			// 
			// tbtnCutToolStripButton
			// 
			this.tbtnCutToolStripButton.Image = global::SimpleCoverSheet.Properties.Resources.CutHS;
			resources.ApplyResources(this.tbtnCutToolStripButton, "tbtnCutToolStripButton");
			this.tbtnCutToolStripButton.Name = "tbtnCutToolStripButton";
			// 
			// tbtnCopyToolStripButton
			// 
			this.tbtnCopyToolStripButton.Image = global::SimpleCoverSheet.Properties.Resources.CopyHS;
			resources.ApplyResources(this.tbtnCopyToolStripButton, "tbtnCopyToolStripButton");
			this.tbtnCopyToolStripButton.Name = "tbtnCopyToolStripButton";
			// 
			// tbtnPasteToolStripButton
			// 
			this.tbtnPasteToolStripButton.Image = global::SimpleCoverSheet.Properties.Resources.PasteHS;
			resources.ApplyResources(this.tbtnPasteToolStripButton, "tbtnPasteToolStripButton");
			this.tbtnPasteToolStripButton.Name = "tbtnPasteToolStripButton";
			// 
			// tbtnDelete
			// 
			this.tbtnDelete.Image = global::SimpleCoverSheet.Properties.Resources.DeleteHS;
			resources.ApplyResources(this.tbtnDelete, "tbtnDelete");
			this.tbtnDelete.Name = "tbtnDelete";
			// 
			// toolStripSeparator12
			// 
			this.toolStripSeparator12.Name = "toolStripSeparator12";
			resources.ApplyResources(this.toolStripSeparator12, "toolStripSeparator12");
			// 
			// tbtnHelp
			// 
			this.tbtnHelp.Image = global::SimpleCoverSheet.Properties.Resources.Help;
			resources.ApplyResources(this.tbtnHelp, "tbtnHelp");
			this.tbtnHelp.Name = "tbtnHelp";
			this.tbtnHelp.Click += new System.EventHandler(this.HelpClick);
			// 
			// tsFormat
			// 
			resources.ApplyResources(this.tsFormat, "tsFormat");
			this.tsFormat.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tbtnBringToFront,
			this.tbtnSendToBack,
			this.tbtnAlignHorizontal,
			this.tbtnAlignVertical,
			this.tbtnAlignTop,
			this.tbtnAlignLeft,
			this.tbtnAlignRight,
			this.tbtnAlignBottom});
			this.tsFormat.Name = "tsFormat";
			this.tsFormat.Click += new System.EventHandler(this.tsFormat_Click);
			// 
			// tbtnBringToFront
			// 
			this.tbtnBringToFront.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnBringToFront.Image = global::SimpleCoverSheet.Properties.Resources.BringToFrontHS;
			resources.ApplyResources(this.tbtnBringToFront, "tbtnBringToFront");
			this.tbtnBringToFront.Name = "tbtnBringToFront";
			this.tbtnBringToFront.Click += new System.EventHandler(this.tbtnBringToFront_Click);
			// 
			// tbtnSendToBack
			// 
			this.tbtnSendToBack.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnSendToBack.Image = global::SimpleCoverSheet.Properties.Resources.SendToBackHS;
			resources.ApplyResources(this.tbtnSendToBack, "tbtnSendToBack");
			this.tbtnSendToBack.Name = "tbtnSendToBack";
			this.tbtnSendToBack.Click += new System.EventHandler(this.tbtnSendToBack_Click);
			// 
			// tbtnAlignHorizontal
			// 
			this.tbtnAlignHorizontal.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnAlignHorizontal.Image = global::SimpleCoverSheet.Properties.Resources.AlignObjectsCenteredHorizontalHS;
			resources.ApplyResources(this.tbtnAlignHorizontal, "tbtnAlignHorizontal");
			this.tbtnAlignHorizontal.Name = "tbtnAlignHorizontal";
			this.tbtnAlignHorizontal.Click += new System.EventHandler(this.tbtnAlignHorizontal_Click);
			// 
			// tbtnAlignVertical
			// 
			this.tbtnAlignVertical.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnAlignVertical.Image = global::SimpleCoverSheet.Properties.Resources.AlignObjectsCenteredVerticalHS;
			resources.ApplyResources(this.tbtnAlignVertical, "tbtnAlignVertical");
			this.tbtnAlignVertical.Name = "tbtnAlignVertical";
			this.tbtnAlignVertical.Click += new System.EventHandler(this.tbtnAlignVertical_Click);
			// 
			// tbtnAlignTop
			// 
			this.tbtnAlignTop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnAlignTop.Image = global::SimpleCoverSheet.Properties.Resources.AlignObjectsTopHS;
			resources.ApplyResources(this.tbtnAlignTop, "tbtnAlignTop");
			this.tbtnAlignTop.Name = "tbtnAlignTop";
			this.tbtnAlignTop.Click += new System.EventHandler(this.tbtnAlignTop_Click);
			// 
			// tbtnAlignLeft
			// 
			this.tbtnAlignLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnAlignLeft.Image = global::SimpleCoverSheet.Properties.Resources.AlignObjectsLeftHS;
			resources.ApplyResources(this.tbtnAlignLeft, "tbtnAlignLeft");
			this.tbtnAlignLeft.Name = "tbtnAlignLeft";
			this.tbtnAlignLeft.Click += new System.EventHandler(this.tbtnAlignLeft_Click);
			// 
			// tbtnAlignRight
			// 
			this.tbtnAlignRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnAlignRight.Image = global::SimpleCoverSheet.Properties.Resources.AlignObjectsRightHS;
			resources.ApplyResources(this.tbtnAlignRight, "tbtnAlignRight");
			this.tbtnAlignRight.Name = "tbtnAlignRight";
			this.tbtnAlignRight.Click += new System.EventHandler(this.tbtnAlignRight_Click);
			// 
			// tbtnAlignBottom
			// 
			this.tbtnAlignBottom.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.tbtnAlignBottom.Image = global::SimpleCoverSheet.Properties.Resources.AlignObjectsBottomHS;
			resources.ApplyResources(this.tbtnAlignBottom, "tbtnAlignBottom");
			this.tbtnAlignBottom.Name = "tbtnAlignBottom";
			this.tbtnAlignBottom.Click += new System.EventHandler(this.tbtnAlignBottom_Click);
			// 
			// toolStripSeparator11
			// 
			this.toolStripSeparator11.Name = "toolStripSeparator11";
			resources.ApplyResources(this.toolStripSeparator11, "toolStripSeparator11");
			// 
			// tsmiCutToolStripMenuItem
			// 
			this.tsmiCutToolStripMenuItem.Image = global::SimpleCoverSheet.Properties.Resources.CutHS;
			resources.ApplyResources(this.tsmiCutToolStripMenuItem, "tsmiCutToolStripMenuItem");
			this.tsmiCutToolStripMenuItem.Name = "tsmiCutToolStripMenuItem";
			// 
			// tsmiCopyToolStripMenuItem
			// 
			this.tsmiCopyToolStripMenuItem.Image = global::SimpleCoverSheet.Properties.Resources.CopyHS;
			resources.ApplyResources(this.tsmiCopyToolStripMenuItem, "tsmiCopyToolStripMenuItem");
			this.tsmiCopyToolStripMenuItem.Name = "tsmiCopyToolStripMenuItem";
			// 
			// tsmiPasteToolStripMenuItem
			// 
			this.tsmiPasteToolStripMenuItem.Image = global::SimpleCoverSheet.Properties.Resources.PasteHS;
			resources.ApplyResources(this.tsmiPasteToolStripMenuItem, "tsmiPasteToolStripMenuItem");
			this.tsmiPasteToolStripMenuItem.Name = "tsmiPasteToolStripMenuItem";
			// 
			// tsmiSelectAllToolStripMenuItem
			// 
			this.tsmiSelectAllToolStripMenuItem.Name = "tsmiSelectAllToolStripMenuItem";
			resources.ApplyResources(this.tsmiSelectAllToolStripMenuItem, "tsmiSelectAllToolStripMenuItem");
			// 
			// toolStripSeparator13
			// 
			this.toolStripSeparator13.Name = "toolStripSeparator13";
			resources.ApplyResources(this.toolStripSeparator13, "toolStripSeparator13");
			// 
			// tsmiEditToolStripMenuItem
			// 
			this.tsmiEditToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiCutToolStripMenuItem,
			this.tsmiCopyToolStripMenuItem,
			this.tsmiPasteToolStripMenuItem,
			this.tsmiDelete,
			this.toolStripSeparator13,
			this.tsmiSelectAllToolStripMenuItem});
			this.tsmiEditToolStripMenuItem.Name = "tsmiEditToolStripMenuItem";
			resources.ApplyResources(this.tsmiEditToolStripMenuItem, "tsmiEditToolStripMenuItem");
			// 
			// tsmiDelete
			// 
			this.tsmiDelete.Image = global::SimpleCoverSheet.Properties.Resources.DeleteHS1;
			this.tsmiDelete.Name = "tsmiDelete";
			resources.ApplyResources(this.tsmiDelete, "tsmiDelete");
			// 
			// msMainMenu
			// 
			this.msMainMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.fileToolStripMenuItem,
			this.tsmiEditToolStripMenuItem,
			this.tsmiInsert,
			this.tsmiMode,
			this.tsmiOptions,
			this.tsmiHelp});
			resources.ApplyResources(this.msMainMenu, "msMainMenu");
			this.msMainMenu.Name = "msMainMenu";
			this.msMainMenu.Click += new System.EventHandler(this.msMainMenu_Click);
			// 
			// fileToolStripMenuItem
			// 
			this.fileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiNew,
			this.tsmiOpen,
			this.tsmiSave,
			this.tsmiSaveAs,
			this.tsmiFirstSplitter,
			this.tsmiPrint,
			this.tsmiSaveAsPdf,
			this.tsmiIndexFile,
			this.tsmiSecondSplitter,
			this.tsmiClose,
			this.tsmiThirdSplitter,
			this.tsmiExit});
			this.fileToolStripMenuItem.Name = "fileToolStripMenuItem";
			resources.ApplyResources(this.fileToolStripMenuItem, "fileToolStripMenuItem");
			// 
			// tsmiNew
			// 
			this.tsmiNew.Image = global::SimpleCoverSheet.Properties.Resources.New;
			this.tsmiNew.Name = "tsmiNew";
			resources.ApplyResources(this.tsmiNew, "tsmiNew");
			this.tsmiNew.Click += new System.EventHandler(this.tsmiNew_Click);
			// 
			// tsmiOpen
			// 
			this.tsmiOpen.Image = global::SimpleCoverSheet.Properties.Resources.Open;
			this.tsmiOpen.Name = "tsmiOpen";
			resources.ApplyResources(this.tsmiOpen, "tsmiOpen");
			this.tsmiOpen.Click += new System.EventHandler(this.tsmiOpenFromFile_Click);
			// 
			// tsmiSave
			// 
			this.tsmiSave.Image = global::SimpleCoverSheet.Properties.Resources.Save;
			this.tsmiSave.Name = "tsmiSave";
			resources.ApplyResources(this.tsmiSave, "tsmiSave");
			this.tsmiSave.Click += new System.EventHandler(this.tsmiSave_Click);
			// 
			// tsmiSaveAs
			// 
			this.tsmiSaveAs.Image = global::SimpleCoverSheet.Properties.Resources.SaveAs;
			this.tsmiSaveAs.Name = "tsmiSaveAs";
			resources.ApplyResources(this.tsmiSaveAs, "tsmiSaveAs");
			this.tsmiSaveAs.Click += new System.EventHandler(this.tsmiSaveToFile_Click);
			// 
			// tsmiSaveAsPdf
			// 
			this.tsmiSaveAsPdf.Image = global::SimpleCoverSheet.Properties.Resources.file_extension_pdf;
			this.tsmiSaveAsPdf.Name = "tsmiSaveAsPdf";
			resources.ApplyResources(this.tsmiSaveAsPdf, "tsmiSaveAsPdf");
			this.tsmiSaveAsPdf.Click += new System.EventHandler(this.SaveAsPDF);
			// 
			// tsmiFirstSplitter
			// 
			this.tsmiFirstSplitter.Name = "tsmiFirstSplitter";
			resources.ApplyResources(this.tsmiFirstSplitter, "tsmiFirstSplitter");
			// 
			// tsmiPrint
			// 
			this.tsmiPrint.Image = global::SimpleCoverSheet.Properties.Resources.Print;
			this.tsmiPrint.Name = "tsmiPrint";
			resources.ApplyResources(this.tsmiPrint, "tsmiPrint");
			this.tsmiPrint.Click += new System.EventHandler(this.PrintClick);
			// 
			// tsmiSecondSplitter
			// 
			this.tsmiSecondSplitter.Name = "tsmiSecondSplitter";
			resources.ApplyResources(this.tsmiSecondSplitter, "tsmiSecondSplitter");
			// 
			// tsmiClose
			// 
			this.tsmiClose.Name = "tsmiClose";
			resources.ApplyResources(this.tsmiClose, "tsmiClose");
			this.tsmiClose.Click += new System.EventHandler(this.tsmiClose_Click);
			// 
			// tsmiThirdSplitter
			// 
			this.tsmiThirdSplitter.Name = "tsmiThirdSplitter";
			resources.ApplyResources(this.tsmiThirdSplitter, "tsmiThirdSplitter");
			// 
			// tsmiExit
			// 
			this.tsmiExit.Name = "tsmiExit";
			resources.ApplyResources(this.tsmiExit, "tsmiExit");
			this.tsmiExit.Click += new System.EventHandler(this.tsmiExit_Click);
			// 
			// tsmiInsert
			// 
			this.tsmiInsert.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiInsertBarcode,
			this.tsmiInsertLabel});
			this.tsmiInsert.Name = "tsmiInsert";
			resources.ApplyResources(this.tsmiInsert, "tsmiInsert");
			// 
			// tsmiInsertBarcode
			// 
			this.tsmiInsertBarcode.Image = global::SimpleCoverSheet.Properties.Resources.BarCode;
			this.tsmiInsertBarcode.Name = "tsmiInsertBarcode";
			resources.ApplyResources(this.tsmiInsertBarcode, "tsmiInsertBarcode");
			this.tsmiInsertBarcode.Click += new System.EventHandler(this.tsmiInsertBarcode_Click);
			// 
			// tsmiInsertLabel
			// 
			this.tsmiInsertLabel.Image = global::SimpleCoverSheet.Properties.Resources.Label;
			this.tsmiInsertLabel.Name = "tsmiInsertLabel";
			resources.ApplyResources(this.tsmiInsertLabel, "tsmiInsertLabel");
			this.tsmiInsertLabel.Click += new System.EventHandler(this.tsmiInsertLabel_Click);
			// 
			// tsmiMode
			// 
			this.tsmiMode.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiDesignMode,
			this.tsmiUserMode});
			this.tsmiMode.Name = "tsmiMode";
			resources.ApplyResources(this.tsmiMode, "tsmiMode");
			// 
			// tsmiDesignMode
			// 
			this.tsmiDesignMode.Checked = true;
			this.tsmiDesignMode.CheckState = System.Windows.Forms.CheckState.Checked;
			this.tsmiDesignMode.Image = global::SimpleCoverSheet.Properties.Resources.Design;
			this.tsmiDesignMode.Name = "tsmiDesignMode";
			resources.ApplyResources(this.tsmiDesignMode, "tsmiDesignMode");
			this.tsmiDesignMode.Click += new System.EventHandler(this.DesignMode_Click);
			// 
			// tsmiUserMode
			// 
			this.tsmiUserMode.Image = global::SimpleCoverSheet.Properties.Resources.Users;
			this.tsmiUserMode.Name = "tsmiUserMode";
			resources.ApplyResources(this.tsmiUserMode, "tsmiUserMode");
			this.tsmiUserMode.Click += new System.EventHandler(this.UserMode_Click);
			// 
			// tsmiOptions
			// 
			this.tsmiOptions.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiOptionsLanguage,
			this.tsmiTools,
			this.fillOrderToolStripMenuItem,
			this.designPasswordToolStripMenuItem});
			this.tsmiOptions.Name = "tsmiOptions";
			resources.ApplyResources(this.tsmiOptions, "tsmiOptions");
			// 
			// tsmiOptionsLanguage
			// 
			this.tsmiOptionsLanguage.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiOptionsLanguageEnglish,
			this.tsmiOptionsLanguageRussian});
			this.tsmiOptionsLanguage.Name = "tsmiOptionsLanguage";
			resources.ApplyResources(this.tsmiOptionsLanguage, "tsmiOptionsLanguage");
			// 
			// tsmiOptionsLanguageEnglish
			// 
			this.tsmiOptionsLanguageEnglish.Name = "tsmiOptionsLanguageEnglish";
			resources.ApplyResources(this.tsmiOptionsLanguageEnglish, "tsmiOptionsLanguageEnglish");
			this.tsmiOptionsLanguageEnglish.Click += new System.EventHandler(this.LanguageClick);
			// 
			// tsmiOptionsLanguageRussian
			// 
			this.tsmiOptionsLanguageRussian.Name = "tsmiOptionsLanguageRussian";
			resources.ApplyResources(this.tsmiOptionsLanguageRussian, "tsmiOptionsLanguageRussian");
			this.tsmiOptionsLanguageRussian.Click += new System.EventHandler(this.LanguageClick);
			// 
			// tsmiTools
			// 
			this.tsmiTools.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiTemplatesManager});
			this.tsmiTools.Name = "tsmiTools";
			resources.ApplyResources(this.tsmiTools, "tsmiTools");
			// 
			// tsmiTemplatesManager
			// 
			this.tsmiTemplatesManager.Name = "tsmiTemplatesManager";
			resources.ApplyResources(this.tsmiTemplatesManager, "tsmiTemplatesManager");
			this.tsmiTemplatesManager.Click += new System.EventHandler(this.tsmiTemplatesManager_Click);
			// 
			// fillOrderToolStripMenuItem
			// 
			this.fillOrderToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.oneRecordPerElementToolStripMenuItem,
			this.oneRecordPerPageToolStripMenuItem,
			this.manualToolStripMenuItem});
			this.fillOrderToolStripMenuItem.Name = "fillOrderToolStripMenuItem";
			resources.ApplyResources(this.fillOrderToolStripMenuItem, "fillOrderToolStripMenuItem");
			// 
			// oneRecordPerElementToolStripMenuItem
			// 
			this.oneRecordPerElementToolStripMenuItem.Name = "oneRecordPerElementToolStripMenuItem";
			resources.ApplyResources(this.oneRecordPerElementToolStripMenuItem, "oneRecordPerElementToolStripMenuItem");
			this.oneRecordPerElementToolStripMenuItem.Click += new System.EventHandler(this.oneRecordPerElementToolStripMenuItem_Click);
			// 
			// oneRecordPerPageToolStripMenuItem
			// 
			this.oneRecordPerPageToolStripMenuItem.Name = "oneRecordPerPageToolStripMenuItem";
			resources.ApplyResources(this.oneRecordPerPageToolStripMenuItem, "oneRecordPerPageToolStripMenuItem");
			this.oneRecordPerPageToolStripMenuItem.Click += new System.EventHandler(this.oneRecordPerPageToolStripMenuItem_Click);
			// 
			// manualToolStripMenuItem
			// 
			this.manualToolStripMenuItem.Name = "manualToolStripMenuItem";
			resources.ApplyResources(this.manualToolStripMenuItem, "manualToolStripMenuItem");
			this.manualToolStripMenuItem.Click += new System.EventHandler(this.manualToolStripMenuItem_Click);
			// 
			// designPasswordToolStripMenuItem
			// 
			this.designPasswordToolStripMenuItem.Name = "designPasswordToolStripMenuItem";
			resources.ApplyResources(this.designPasswordToolStripMenuItem, "designPasswordToolStripMenuItem");
			this.designPasswordToolStripMenuItem.Click += new System.EventHandler(this.designPasswordToolStripMenuItem_Click);
			// 
			// tsmiHelp
			// 
			this.tsmiHelp.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.tsmiManual,
			this.templateManagerToolStripMenuItem,
			this.toolStripMenuItem4,
			this.tsmiLicense,
			this.toolStripMenuItem5,
			this.tsmiAbout});
			this.tsmiHelp.Name = "tsmiHelp";
			resources.ApplyResources(this.tsmiHelp, "tsmiHelp");
			// 
			// tsmiManual
			// 
			this.tsmiManual.Image = global::SimpleCoverSheet.Properties.Resources.Help;
			this.tsmiManual.Name = "tsmiManual";
			resources.ApplyResources(this.tsmiManual, "tsmiManual");
			this.tsmiManual.Click += new System.EventHandler(this.HelpClick);
			// 
			// templateManagerToolStripMenuItem
			// 
			this.templateManagerToolStripMenuItem.Name = "templateManagerToolStripMenuItem";
			resources.ApplyResources(this.templateManagerToolStripMenuItem, "templateManagerToolStripMenuItem");
			this.templateManagerToolStripMenuItem.Click += new System.EventHandler(this.templateManagerToolStripMenuItem_Click);
			// 
			// toolStripMenuItem4
			// 
			this.toolStripMenuItem4.Name = "toolStripMenuItem4";
			resources.ApplyResources(this.toolStripMenuItem4, "toolStripMenuItem4");
			// 
			// tsmiLicense
			// 
			this.tsmiLicense.Name = "tsmiLicense";
			resources.ApplyResources(this.tsmiLicense, "tsmiLicense");
			this.tsmiLicense.Click += new System.EventHandler(this.LicenseClick);
			// 
			// toolStripMenuItem5
			// 
			this.toolStripMenuItem5.Name = "toolStripMenuItem5";
			resources.ApplyResources(this.toolStripMenuItem5, "toolStripMenuItem5");
			// 
			// tsmiAbout
			// 
			this.tsmiAbout.Name = "tsmiAbout";
			resources.ApplyResources(this.tsmiAbout, "tsmiAbout");
			this.tsmiAbout.Click += new System.EventHandler(this.tsmiAbout_Click);
			// 
			// iiMainMenuImages
			// 
			this.iiMainMenuImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit;
			resources.ApplyResources(this.iiMainMenuImages, "iiMainMenuImages");
			this.iiMainMenuImages.TransparentColor = System.Drawing.Color.Transparent;
			// 
			// cmsContextMenu
			// 
			this.cmsContextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
			this.cutToolStripMenuItem,
			this.tsmiCopy,
			this.pasteToolStripMenuItem,
			this.deleteToolStripMenuItem});
			this.cmsContextMenu.Name = "cmsContextMenu";
			resources.ApplyResources(this.cmsContextMenu, "cmsContextMenu");
			// 
			// cutToolStripMenuItem
			// 
			this.cutToolStripMenuItem.Name = "cutToolStripMenuItem";
			resources.ApplyResources(this.cutToolStripMenuItem, "cutToolStripMenuItem");
			// 
			// tsmiCopy
			// 
			this.tsmiCopy.Name = "tsmiCopy";
			resources.ApplyResources(this.tsmiCopy, "tsmiCopy");
			// 
			// pasteToolStripMenuItem
			// 
			this.pasteToolStripMenuItem.Name = "pasteToolStripMenuItem";
			resources.ApplyResources(this.pasteToolStripMenuItem, "pasteToolStripMenuItem");
			// 
			// deleteToolStripMenuItem
			// 
			this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
			resources.ApplyResources(this.deleteToolStripMenuItem, "deleteToolStripMenuItem");
			// 
			// tsmiIndexFile
			// 
			this.tsmiIndexFile.Image = global::SimpleCoverSheet.Properties.Resources.AddFile_16x16;
			this.tsmiIndexFile.Name = "tsmiIndexFile";
			resources.ApplyResources(this.tsmiIndexFile, "tsmiIndexFile");
			this.tsmiIndexFile.Click += new System.EventHandler(this.IndexFile);
			// 
			// MainForm
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.tscMain);
			this.Controls.Add(this.msMainMenu);
			this.DoubleBuffered = true;
			this.MainMenuStrip = this.msMainMenu;
			this.Name = "MainForm";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.MainFormClosed);
			this.Load += new System.EventHandler(this.MainForm_Load);
			this.tscMain.ContentPanel.ResumeLayout(false);
			this.tscMain.TopToolStripPanel.ResumeLayout(false);
			this.tscMain.TopToolStripPanel.PerformLayout();
			this.tscMain.ResumeLayout(false);
			this.tscMain.PerformLayout();
			this.splitContainer1.Panel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
			this.splitContainer1.ResumeLayout(false);
			this.pnlProperties.ResumeLayout(false);
			this.tsMain.ResumeLayout(false);
			this.tsMain.PerformLayout();
			this.tsOpenSave.ResumeLayout(false);
			this.tsOpenSave.PerformLayout();
			this.tsFormat.ResumeLayout(false);
			this.tsFormat.PerformLayout();
			this.msMainMenu.ResumeLayout(false);
			this.msMainMenu.PerformLayout();
			this.cmsContextMenu.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private System.Windows.Forms.MenuStrip msMainMenu;
		private System.Windows.Forms.ToolStripMenuItem fileToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem tsmiOpen;
		private System.Windows.Forms.ToolStripMenuItem tsmiSaveAs;
		private System.Windows.Forms.ToolStripMenuItem tsmiSave;
		private System.Windows.Forms.ToolStripSeparator tsmiFirstSplitter;
		private System.Windows.Forms.ToolStripMenuItem tsmiClose;
		private System.Windows.Forms.ToolStripSeparator tsmiThirdSplitter;
		private System.Windows.Forms.ToolStripMenuItem tsmiExit;
		private System.Windows.Forms.ImageList iiMainMenuImages;
		private System.Windows.Forms.ToolStripMenuItem tsmiInsert;
		private System.Windows.Forms.ToolStripMenuItem tsmiInsertLabel;
		private System.Windows.Forms.ToolStripMenuItem tsmiInsertBarcode;
		private System.Windows.Forms.ToolStripMenuItem tsmiMode;
		private System.Windows.Forms.ToolStripMenuItem tsmiDesignMode;
		private System.Windows.Forms.ToolStripMenuItem tsmiUserMode;
		private System.Windows.Forms.ToolStripMenuItem tsmiHelp;
		private System.Windows.Forms.ToolStripMenuItem tsmiManual;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem4;
		private System.Windows.Forms.ToolStripMenuItem tsmiLicense;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem5;
		private System.Windows.Forms.ToolStripMenuItem tsmiAbout;
		private System.Windows.Forms.ToolStripMenuItem tsmiPrint;
		private System.Windows.Forms.ToolStripSeparator tsmiSecondSplitter;
		private System.Windows.Forms.ToolStripContainer tscMain;
		private System.Windows.Forms.ToolStrip tsOpenSave;
		private System.Windows.Forms.ToolStripButton tbtnNew;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
		private System.Windows.Forms.ToolStripButton tbtnHelp;
		private System.Windows.Forms.ToolStripMenuItem tsmiNew;
		private System.Windows.Forms.SplitContainer splitContainer1;
		private System.Windows.Forms.ToolStrip tsMain;
		private System.Windows.Forms.ToolStripButton tbtnInsertLabel;
		private System.Windows.Forms.ToolStripButton tbtnInsertBarcode;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
		private System.Windows.Forms.ToolStripButton tbtnDesignMode;
		private System.Windows.Forms.ToolStripButton tbtnUserMode;
		private System.Windows.Forms.PropertyGrid pgProperties;
		private System.Windows.Forms.Panel pnlProperties;
		private System.Windows.Forms.Panel pnlNavigation;
		private System.Windows.Forms.ComboBox cboControls;
		private System.Windows.Forms.ToolStripButton tbtnOpen;
		private System.Windows.Forms.ToolStripButton tbtnSave;
		private System.Windows.Forms.ToolStripMenuItem tsmiOptions;
		private System.Windows.Forms.ToolStripMenuItem tsmiOptionsLanguage;
		private System.Windows.Forms.ToolStripMenuItem tsmiOptionsLanguageEnglish;
		private System.Windows.Forms.ToolStripMenuItem tsmiOptionsLanguageRussian;
		private System.Windows.Forms.ToolStripButton tbtnPrint;
		private System.Windows.Forms.ToolStrip tsFormat;
		private System.Windows.Forms.ToolStripButton tbtnBringToFront;
		private System.Windows.Forms.ToolStripButton tbtnSendToBack;
		private System.Windows.Forms.ToolStripButton tbtnAlignHorizontal;
		private System.Windows.Forms.ToolStripButton tbtnAlignVertical;
		private System.Windows.Forms.ToolStripButton tbtnAlignTop;
		private System.Windows.Forms.ToolStripButton tbtnAlignLeft;
		private System.Windows.Forms.ToolStripButton tbtnAlignRight;
		private System.Windows.Forms.ToolStripButton tbtnAlignBottom;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator12;
		private System.Windows.Forms.ToolStripButton tbtnCutToolStripButton;
		private System.Windows.Forms.ToolStripButton tbtnPasteToolStripButton;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator11;
		private System.Windows.Forms.ToolStripMenuItem tsmiCopyToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem tsmiPasteToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem tsmiSelectAllToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator13;
		private System.Windows.Forms.ToolStripMenuItem tsmiEditToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem tsmiDelete;
		private System.Windows.Forms.ToolStripButton tbtnDelete;
		private System.Windows.Forms.ToolStripButton tbtnCopyToolStripButton;
		private System.Windows.Forms.ToolStripMenuItem tsmiCutToolStripMenuItem;
		private System.Windows.Forms.ContextMenuStrip cmsContextMenu;
		private System.Windows.Forms.ToolStripMenuItem tsmiCopy;
		private System.Windows.Forms.ToolStripMenuItem cutToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem pasteToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem deleteToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem tsmiTools;
		private System.Windows.Forms.ToolStripMenuItem tsmiTemplatesManager;
		private System.Windows.Forms.ToolStripMenuItem fillOrderToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem oneRecordPerElementToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem oneRecordPerPageToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem manualToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem templateManagerToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem designPasswordToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem tsmiSaveAsPdf;
		private System.Windows.Forms.ToolStripMenuItem tsmiIndexFile;
		private System.Windows.Forms.ToolStripButton tbtnSavePdf;
		private System.Windows.Forms.ToolStripButton tbtnIndexFile;
	}
}
