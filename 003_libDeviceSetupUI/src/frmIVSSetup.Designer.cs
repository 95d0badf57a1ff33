namespace libDeviceSetupUI
{
    partial class frmIVSSetup
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.tlpMain = new System.Windows.Forms.TableLayoutPanel();
            this.picView1 = new System.Windows.Forms.PictureBox();
            this.tlpROI1 = new System.Windows.Forms.TableLayoutPanel();
            this.lblROI1 = new System.Windows.Forms.Label();
            this.lstROI1 = new System.Windows.Forms.ListBox();
            this.btnClearPoints1 = new System.Windows.Forms.Button();
            this.pnlMainItems = new System.Windows.Forms.Panel();
            this.rbFlame = new System.Windows.Forms.RadioButton();
            this.rbOccupied = new System.Windows.Forms.RadioButton();
            this.rbLoitering = new System.Windows.Forms.RadioButton();
            this.rbFall = new System.Windows.Forms.RadioButton();
            this.rbFighting = new System.Windows.Forms.RadioButton();
            this.rbPeopleCounting = new System.Windows.Forms.RadioButton();
            this.rbRemoval = new System.Windows.Forms.RadioButton();
            this.rbAbandon = new System.Windows.Forms.RadioButton();
            this.rbDetectionZone = new System.Windows.Forms.RadioButton();
            this.picView = new System.Windows.Forms.PictureBox();
            this.tabMainItems = new System.Windows.Forms.TabControl();
            this.tpDetectionZone = new System.Windows.Forms.TabPage();
            this.chkDetectZoneROIEnabled = new System.Windows.Forms.CheckBox();
            this.tpAbandon = new System.Windows.Forms.TabPage();
            this.chkAbandonROIEnabled = new System.Windows.Forms.CheckBox();
            this.tpRemoval = new System.Windows.Forms.TabPage();
            this.chkRemovalROIEnabled = new System.Windows.Forms.CheckBox();
            this.lblRemovalSensitivityValue = new System.Windows.Forms.Label();
            this.lblRemovalSensitivity = new System.Windows.Forms.Label();
            this.hsbRemovalSensitivity = new System.Windows.Forms.HScrollBar();
            this.tpPeopleCounting = new System.Windows.Forms.TabPage();
            this.chkPeopleCountingEnabled = new System.Windows.Forms.CheckBox();
            this.lblParallelNumValue = new System.Windows.Forms.Label();
            this.lblParallelNum = new System.Windows.Forms.Label();
            this.hsbParallNum = new System.Windows.Forms.HScrollBar();
            this.tpFighting = new System.Windows.Forms.TabPage();
            this.nudHumanHeight = new System.Windows.Forms.NumericUpDown();
            this.lblHumanHeight = new System.Windows.Forms.Label();
            this.nudAlarmInterval = new System.Windows.Forms.NumericUpDown();
            this.lblAlarmInterval = new System.Windows.Forms.Label();
            this.lblFightingSensitivityValue = new System.Windows.Forms.Label();
            this.lblFightingSensitivity = new System.Windows.Forms.Label();
            this.hsbFightingSensitivity = new System.Windows.Forms.HScrollBar();
            this.tpFall = new System.Windows.Forms.TabPage();
            this.chkFallEnabled = new System.Windows.Forms.CheckBox();
            this.lblFallSensitivityValue = new System.Windows.Forms.Label();
            this.lblFallSensitivity = new System.Windows.Forms.Label();
            this.hsbFallSensitivity = new System.Windows.Forms.HScrollBar();
            this.tpLoitering = new System.Windows.Forms.TabPage();
            this.chkLoiteringEnabled = new System.Windows.Forms.CheckBox();
            this.nudLoiteringSeconds = new System.Windows.Forms.NumericUpDown();
            this.lblLoiteringSeconds = new System.Windows.Forms.Label();
            this.lblLoiteringSensitivityValue = new System.Windows.Forms.Label();
            this.lblLoiteringSensitivity = new System.Windows.Forms.Label();
            this.hsbLoiteringSensitivity = new System.Windows.Forms.HScrollBar();
            this.tpOccupied = new System.Windows.Forms.TabPage();
            this.tlpOccupiedROISettings = new System.Windows.Forms.TableLayoutPanel();
            this.hsbOccupiedNum = new System.Windows.Forms.HScrollBar();
            this.lblOccupiedNumValue = new System.Windows.Forms.Label();
            this.lblOccupiedNum = new System.Windows.Forms.Label();
            this.chkOccupiedEnabled = new System.Windows.Forms.CheckBox();
            this.lblOccupiedROIName = new System.Windows.Forms.Label();
            this.txtOccupiedROIName = new System.Windows.Forms.TextBox();
            this.lblOccupiedThreshold = new System.Windows.Forms.Label();
            this.lblOccupiedThresholdValue = new System.Windows.Forms.Label();
            this.hsbOccupiedThreshold = new System.Windows.Forms.HScrollBar();
            this.lblOccupiedFilter = new System.Windows.Forms.Label();
            this.lblOccupiedFilterValue = new System.Windows.Forms.Label();
            this.hsbOccupiedFilter = new System.Windows.Forms.HScrollBar();
            this.lblOccupiedCurrent = new System.Windows.Forms.Label();
            this.lblOccupiedCurrentValue = new System.Windows.Forms.Label();
            this.lblOccupiedComplex = new System.Windows.Forms.Label();
            this.lblOccupiedComplexValue = new System.Windows.Forms.Label();
            this.hsbOccupiedComplex = new System.Windows.Forms.HScrollBar();
            this.lblOccupiedCarFront = new System.Windows.Forms.Label();
            this.lblOccupiedLicensePlate = new System.Windows.Forms.Label();
            this.lblOccupiedWheel = new System.Windows.Forms.Label();
            this.lblOccupiedBackground = new System.Windows.Forms.Label();
            this.lblOccupiedCarFrontValue = new System.Windows.Forms.Label();
            this.lblOccupiedLicensePlateValue = new System.Windows.Forms.Label();
            this.lblOccupiedWheelValue = new System.Windows.Forms.Label();
            this.lblOccupiedBackgroundValue = new System.Windows.Forms.Label();
            this.hsbOccupiedCarFront = new System.Windows.Forms.HScrollBar();
            this.hsbOccupiedLicensePlate = new System.Windows.Forms.HScrollBar();
            this.hsbOccupiedWheel = new System.Windows.Forms.HScrollBar();
            this.hsbOccupiedBackground = new System.Windows.Forms.HScrollBar();
            this.tpFlame = new System.Windows.Forms.TabPage();
            this.tlpFlame = new System.Windows.Forms.TableLayoutPanel();
            this.chkFlameFireEnabled = new System.Windows.Forms.CheckBox();
            this.chkFlameSmokeEnabled = new System.Windows.Forms.CheckBox();
            this.lblFlameFireRule = new System.Windows.Forms.Label();
            this.lblFlameSmokeRule = new System.Windows.Forms.Label();
            this.lblFlameDNNSensitivity = new System.Windows.Forms.Label();
            this.lblFlameDWTSensitivity = new System.Windows.Forms.Label();
            this.lblFlameDNNSensitivityValue = new System.Windows.Forms.Label();
            this.lblFlameDWTSensitivityValue = new System.Windows.Forms.Label();
            this.cboFlameFireRule = new System.Windows.Forms.ComboBox();
            this.cboFlameSmokeRule = new System.Windows.Forms.ComboBox();
            this.hsbFlameDNNSensitivity = new System.Windows.Forms.HScrollBar();
            this.hsbFlameDWTSensitivity = new System.Windows.Forms.HScrollBar();
            this.tlpROI = new System.Windows.Forms.TableLayoutPanel();
            this.lblROI = new System.Windows.Forms.Label();
            this.lstROI = new System.Windows.Forms.ListBox();
            this.btnClearPoints = new System.Windows.Forms.Button();
            this.pnlCurDetection = new System.Windows.Forms.Panel();
            this.cboCurrentDetection = new System.Windows.Forms.ComboBox();
            this.lblCurrentDetection = new System.Windows.Forms.Label();
            this.tlpButton = new System.Windows.Forms.TableLayoutPanel();
            this.btnApply = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.gbCameraTampering = new System.Windows.Forms.GroupBox();
            this.chkTamperingEnabled = new System.Windows.Forms.CheckBox();
            this.lblCameraTamperingSensitivityValue = new System.Windows.Forms.Label();
            this.lblCameraTamperingSensitivity = new System.Windows.Forms.Label();
            this.hsbCameraTamperingSensitivity = new System.Windows.Forms.HScrollBar();
            this.lblLPRSettings = new System.Windows.Forms.Label();
            this.tlpLPRROISettings = new System.Windows.Forms.TableLayoutPanel();
            this.txtLPRROIName = new System.Windows.Forms.TextBox();
            this.lblLPRROIName = new System.Windows.Forms.Label();
            this.chkLPRROIEnabled = new System.Windows.Forms.CheckBox();
            this.tlpMain.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picView1)).BeginInit();
            this.tlpROI1.SuspendLayout();
            this.pnlMainItems.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picView)).BeginInit();
            this.tabMainItems.SuspendLayout();
            this.tpDetectionZone.SuspendLayout();
            this.tpAbandon.SuspendLayout();
            this.tpRemoval.SuspendLayout();
            this.tpPeopleCounting.SuspendLayout();
            this.tpFighting.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudHumanHeight)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudAlarmInterval)).BeginInit();
            this.tpFall.SuspendLayout();
            this.tpLoitering.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudLoiteringSeconds)).BeginInit();
            this.tpOccupied.SuspendLayout();
            this.tlpOccupiedROISettings.SuspendLayout();
            this.tpFlame.SuspendLayout();
            this.tlpFlame.SuspendLayout();
            this.tlpROI.SuspendLayout();
            this.pnlCurDetection.SuspendLayout();
            this.tlpButton.SuspendLayout();
            this.gbCameraTampering.SuspendLayout();
            this.tlpLPRROISettings.SuspendLayout();
            this.SuspendLayout();
            // 
            // tlpMain
            // 
            this.tlpMain.ColumnCount = 6;
            this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 0F));
            this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80F));
            this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 480F));
            this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80F));
            this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 480F));
            this.tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpMain.Controls.Add(this.picView1, 4, 2);
            this.tlpMain.Controls.Add(this.tlpROI1, 3, 2);
            this.tlpMain.Controls.Add(this.pnlMainItems, 0, 0);
            this.tlpMain.Controls.Add(this.picView, 2, 2);
            this.tlpMain.Controls.Add(this.tabMainItems, 1, 4);
            this.tlpMain.Controls.Add(this.tlpROI, 1, 2);
            this.tlpMain.Controls.Add(this.pnlCurDetection, 0, 1);
            this.tlpMain.Controls.Add(this.tlpButton, 0, 6);
            this.tlpMain.Controls.Add(this.gbCameraTampering, 1, 5);
            this.tlpMain.Controls.Add(this.lblLPRSettings, 4, 1);
            this.tlpMain.Controls.Add(this.tlpLPRROISettings, 4, 4);
            this.tlpMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpMain.Location = new System.Drawing.Point(0, 0);
            this.tlpMain.Margin = new System.Windows.Forms.Padding(0);
            this.tlpMain.Name = "tlpMain";
            this.tlpMain.RowCount = 7;
            this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8F));
            this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32F));
            this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 360F));
            this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8F));
            this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 64F));
            this.tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32F));
            this.tlpMain.Size = new System.Drawing.Size(1130, 670);
            this.tlpMain.TabIndex = 0;
            // 
            // picView1
            // 
            this.picView1.BackColor = System.Drawing.Color.Black;
            this.picView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picView1.Location = new System.Drawing.Point(640, 40);
            this.picView1.Margin = new System.Windows.Forms.Padding(0);
            this.picView1.Name = "picView1";
            this.picView1.Size = new System.Drawing.Size(480, 360);
            this.picView1.TabIndex = 15;
            this.picView1.TabStop = false;
            // 
            // tlpROI1
            // 
            this.tlpROI1.ColumnCount = 1;
            this.tlpROI1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpROI1.Controls.Add(this.lblROI1, 0, 0);
            this.tlpROI1.Controls.Add(this.lstROI1, 0, 1);
            this.tlpROI1.Controls.Add(this.btnClearPoints1, 0, 2);
            this.tlpROI1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpROI1.Location = new System.Drawing.Point(564, 40);
            this.tlpROI1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.tlpROI1.Name = "tlpROI1";
            this.tlpROI1.RowCount = 3;
            this.tlpROI1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpROI1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpROI1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48F));
            this.tlpROI1.Size = new System.Drawing.Size(72, 360);
            this.tlpROI1.TabIndex = 14;
            // 
            // lblROI1
            // 
            this.lblROI1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblROI1.Location = new System.Drawing.Point(3, 0);
            this.lblROI1.Name = "lblROI1";
            this.lblROI1.Size = new System.Drawing.Size(66, 20);
            this.lblROI1.TabIndex = 0;
            this.lblROI1.Text = "ROI";
            this.lblROI1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lstROI1
            // 
            this.lstROI1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lstROI1.FormattingEnabled = true;
            this.lstROI1.ItemHeight = 15;
            this.lstROI1.Location = new System.Drawing.Point(3, 23);
            this.lstROI1.Name = "lstROI1";
            this.lstROI1.Size = new System.Drawing.Size(66, 274);
            this.lstROI1.TabIndex = 1;
            this.lstROI1.MouseClick += new System.Windows.Forms.MouseEventHandler(this.lstROI1_MouseClick);
            this.lstROI1.SelectedIndexChanged += new System.EventHandler(this.lstROI1_SelectedIndexChanged);
            // 
            // btnClearPoints1
            // 
            this.btnClearPoints1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnClearPoints1.Location = new System.Drawing.Point(3, 315);
            this.btnClearPoints1.Name = "btnClearPoints1";
            this.btnClearPoints1.Size = new System.Drawing.Size(66, 42);
            this.btnClearPoints1.TabIndex = 2;
            this.btnClearPoints1.Text = "Clear Points";
            this.btnClearPoints1.UseVisualStyleBackColor = true;
            this.btnClearPoints1.Click += new System.EventHandler(this.btnClearPoints1_Click);
            // 
            // pnlMainItems
            // 
            this.pnlMainItems.Controls.Add(this.rbFlame);
            this.pnlMainItems.Controls.Add(this.rbOccupied);
            this.pnlMainItems.Controls.Add(this.rbLoitering);
            this.pnlMainItems.Controls.Add(this.rbFall);
            this.pnlMainItems.Controls.Add(this.rbFighting);
            this.pnlMainItems.Controls.Add(this.rbPeopleCounting);
            this.pnlMainItems.Controls.Add(this.rbRemoval);
            this.pnlMainItems.Controls.Add(this.rbAbandon);
            this.pnlMainItems.Controls.Add(this.rbDetectionZone);
            this.pnlMainItems.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlMainItems.Location = new System.Drawing.Point(0, 0);
            this.pnlMainItems.Margin = new System.Windows.Forms.Padding(0);
            this.pnlMainItems.Name = "pnlMainItems";
            this.tlpMain.SetRowSpan(this.pnlMainItems, 5);
            this.pnlMainItems.Size = new System.Drawing.Size(1, 574);
            this.pnlMainItems.TabIndex = 7;
            // 
            // rbFlame
            // 
            this.rbFlame.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbFlame.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbFlame.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbFlame.FlatAppearance.BorderSize = 0;
            this.rbFlame.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbFlame.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbFlame.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbFlame.Font = new System.Drawing.Font("Arial", 12F);
            this.rbFlame.ForeColor = System.Drawing.Color.Black;
            this.rbFlame.Location = new System.Drawing.Point(0, 256);
            this.rbFlame.Margin = new System.Windows.Forms.Padding(0);
            this.rbFlame.Name = "rbFlame";
            this.rbFlame.Size = new System.Drawing.Size(1, 32);
            this.rbFlame.TabIndex = 12;
            this.rbFlame.Text = "Flame";
            this.rbFlame.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbFlame.UseVisualStyleBackColor = true;
            this.rbFlame.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbOccupied
            // 
            this.rbOccupied.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbOccupied.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbOccupied.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbOccupied.FlatAppearance.BorderSize = 0;
            this.rbOccupied.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbOccupied.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbOccupied.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbOccupied.Font = new System.Drawing.Font("Arial", 12F);
            this.rbOccupied.ForeColor = System.Drawing.Color.Black;
            this.rbOccupied.Location = new System.Drawing.Point(0, 224);
            this.rbOccupied.Margin = new System.Windows.Forms.Padding(0);
            this.rbOccupied.Name = "rbOccupied";
            this.rbOccupied.Size = new System.Drawing.Size(1, 32);
            this.rbOccupied.TabIndex = 11;
            this.rbOccupied.Text = "Occupied";
            this.rbOccupied.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbOccupied.UseVisualStyleBackColor = true;
            this.rbOccupied.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbLoitering
            // 
            this.rbLoitering.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbLoitering.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbLoitering.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbLoitering.FlatAppearance.BorderSize = 0;
            this.rbLoitering.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbLoitering.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbLoitering.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbLoitering.Font = new System.Drawing.Font("Arial", 12F);
            this.rbLoitering.ForeColor = System.Drawing.Color.Black;
            this.rbLoitering.Location = new System.Drawing.Point(0, 192);
            this.rbLoitering.Margin = new System.Windows.Forms.Padding(0);
            this.rbLoitering.Name = "rbLoitering";
            this.rbLoitering.Size = new System.Drawing.Size(1, 32);
            this.rbLoitering.TabIndex = 10;
            this.rbLoitering.Text = "Loitering";
            this.rbLoitering.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbLoitering.UseVisualStyleBackColor = true;
            this.rbLoitering.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbFall
            // 
            this.rbFall.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbFall.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbFall.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbFall.FlatAppearance.BorderSize = 0;
            this.rbFall.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbFall.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbFall.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbFall.Font = new System.Drawing.Font("Arial", 12F);
            this.rbFall.ForeColor = System.Drawing.Color.Black;
            this.rbFall.Location = new System.Drawing.Point(0, 160);
            this.rbFall.Margin = new System.Windows.Forms.Padding(0);
            this.rbFall.Name = "rbFall";
            this.rbFall.Size = new System.Drawing.Size(1, 32);
            this.rbFall.TabIndex = 9;
            this.rbFall.Text = "Fall";
            this.rbFall.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbFall.UseVisualStyleBackColor = true;
            this.rbFall.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbFighting
            // 
            this.rbFighting.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbFighting.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbFighting.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbFighting.FlatAppearance.BorderSize = 0;
            this.rbFighting.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbFighting.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbFighting.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbFighting.Font = new System.Drawing.Font("Arial", 12F);
            this.rbFighting.ForeColor = System.Drawing.Color.Black;
            this.rbFighting.Location = new System.Drawing.Point(0, 128);
            this.rbFighting.Margin = new System.Windows.Forms.Padding(0);
            this.rbFighting.Name = "rbFighting";
            this.rbFighting.Size = new System.Drawing.Size(1, 32);
            this.rbFighting.TabIndex = 8;
            this.rbFighting.Text = "Fighting";
            this.rbFighting.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbFighting.UseVisualStyleBackColor = true;
            this.rbFighting.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbPeopleCounting
            // 
            this.rbPeopleCounting.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbPeopleCounting.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbPeopleCounting.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbPeopleCounting.FlatAppearance.BorderSize = 0;
            this.rbPeopleCounting.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbPeopleCounting.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbPeopleCounting.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbPeopleCounting.Font = new System.Drawing.Font("Arial", 12F);
            this.rbPeopleCounting.ForeColor = System.Drawing.Color.Black;
            this.rbPeopleCounting.Location = new System.Drawing.Point(0, 96);
            this.rbPeopleCounting.Margin = new System.Windows.Forms.Padding(0);
            this.rbPeopleCounting.Name = "rbPeopleCounting";
            this.rbPeopleCounting.Size = new System.Drawing.Size(1, 32);
            this.rbPeopleCounting.TabIndex = 7;
            this.rbPeopleCounting.Text = "PeopleCounting";
            this.rbPeopleCounting.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbPeopleCounting.UseVisualStyleBackColor = true;
            this.rbPeopleCounting.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbRemoval
            // 
            this.rbRemoval.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbRemoval.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbRemoval.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbRemoval.FlatAppearance.BorderSize = 0;
            this.rbRemoval.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbRemoval.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbRemoval.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbRemoval.Font = new System.Drawing.Font("Arial", 12F);
            this.rbRemoval.ForeColor = System.Drawing.Color.Black;
            this.rbRemoval.Location = new System.Drawing.Point(0, 64);
            this.rbRemoval.Margin = new System.Windows.Forms.Padding(0);
            this.rbRemoval.Name = "rbRemoval";
            this.rbRemoval.Size = new System.Drawing.Size(1, 32);
            this.rbRemoval.TabIndex = 5;
            this.rbRemoval.Text = "Removal";
            this.rbRemoval.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbRemoval.UseVisualStyleBackColor = true;
            this.rbRemoval.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbAbandon
            // 
            this.rbAbandon.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbAbandon.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbAbandon.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbAbandon.FlatAppearance.BorderSize = 0;
            this.rbAbandon.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbAbandon.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbAbandon.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbAbandon.Font = new System.Drawing.Font("Arial", 12F);
            this.rbAbandon.ForeColor = System.Drawing.Color.Black;
            this.rbAbandon.Location = new System.Drawing.Point(0, 32);
            this.rbAbandon.Margin = new System.Windows.Forms.Padding(0);
            this.rbAbandon.Name = "rbAbandon";
            this.rbAbandon.Size = new System.Drawing.Size(1, 32);
            this.rbAbandon.TabIndex = 4;
            this.rbAbandon.Text = "Abandon";
            this.rbAbandon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbAbandon.UseVisualStyleBackColor = true;
            this.rbAbandon.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // rbDetectionZone
            // 
            this.rbDetectionZone.Appearance = System.Windows.Forms.Appearance.Button;
            this.rbDetectionZone.Checked = true;
            this.rbDetectionZone.Cursor = System.Windows.Forms.Cursors.Hand;
            this.rbDetectionZone.Dock = System.Windows.Forms.DockStyle.Top;
            this.rbDetectionZone.FlatAppearance.BorderSize = 0;
            this.rbDetectionZone.FlatAppearance.CheckedBackColor = System.Drawing.Color.Gray;
            this.rbDetectionZone.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightGray;
            this.rbDetectionZone.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.rbDetectionZone.Font = new System.Drawing.Font("Arial", 12F);
            this.rbDetectionZone.ForeColor = System.Drawing.Color.Black;
            this.rbDetectionZone.Location = new System.Drawing.Point(0, 0);
            this.rbDetectionZone.Margin = new System.Windows.Forms.Padding(0);
            this.rbDetectionZone.Name = "rbDetectionZone";
            this.rbDetectionZone.Size = new System.Drawing.Size(1, 32);
            this.rbDetectionZone.TabIndex = 3;
            this.rbDetectionZone.TabStop = true;
            this.rbDetectionZone.Text = "Detection Zone";
            this.rbDetectionZone.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rbDetectionZone.UseVisualStyleBackColor = true;
            this.rbDetectionZone.CheckedChanged += new System.EventHandler(this.rbMainItems_CheckChanged);
            // 
            // picView
            // 
            this.picView.BackColor = System.Drawing.Color.Black;
            this.picView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picView.Location = new System.Drawing.Point(80, 40);
            this.picView.Margin = new System.Windows.Forms.Padding(0);
            this.picView.Name = "picView";
            this.picView.Size = new System.Drawing.Size(480, 360);
            this.picView.TabIndex = 8;
            this.picView.TabStop = false;
            // 
            // tabMainItems
            // 
            this.tabMainItems.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tabMainItems.Appearance = System.Windows.Forms.TabAppearance.FlatButtons;
            this.tlpMain.SetColumnSpan(this.tabMainItems, 2);
            this.tabMainItems.Controls.Add(this.tpDetectionZone);
            this.tabMainItems.Controls.Add(this.tpAbandon);
            this.tabMainItems.Controls.Add(this.tpRemoval);
            this.tabMainItems.Controls.Add(this.tpPeopleCounting);
            this.tabMainItems.Controls.Add(this.tpFighting);
            this.tabMainItems.Controls.Add(this.tpFall);
            this.tabMainItems.Controls.Add(this.tpLoitering);
            this.tabMainItems.Controls.Add(this.tpOccupied);
            this.tabMainItems.Controls.Add(this.tpFlame);
            this.tabMainItems.Location = new System.Drawing.Point(3, 411);
            this.tabMainItems.Name = "tabMainItems";
            this.tabMainItems.SelectedIndex = 0;
            this.tabMainItems.Size = new System.Drawing.Size(554, 160);
            this.tabMainItems.TabIndex = 9;
            this.tabMainItems.Selected += new System.Windows.Forms.TabControlEventHandler(this.tabMainItems_Selected);
            // 
            // tpDetectionZone
            // 
            this.tpDetectionZone.Controls.Add(this.chkDetectZoneROIEnabled);
            this.tpDetectionZone.Location = new System.Drawing.Point(4, 27);
            this.tpDetectionZone.Name = "tpDetectionZone";
            this.tpDetectionZone.Padding = new System.Windows.Forms.Padding(3);
            this.tpDetectionZone.Size = new System.Drawing.Size(546, 129);
            this.tpDetectionZone.TabIndex = 0;
            this.tpDetectionZone.Text = "DetectionZone";
            this.tpDetectionZone.UseVisualStyleBackColor = true;
            // 
            // chkDetectZoneROIEnabled
            // 
            this.chkDetectZoneROIEnabled.AutoSize = true;
            this.chkDetectZoneROIEnabled.Dock = System.Windows.Forms.DockStyle.Left;
            this.chkDetectZoneROIEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkDetectZoneROIEnabled.Name = "chkDetectZoneROIEnabled";
            this.chkDetectZoneROIEnabled.Size = new System.Drawing.Size(72, 123);
            this.chkDetectZoneROIEnabled.TabIndex = 0;
            this.chkDetectZoneROIEnabled.Text = "Enabled";
            this.chkDetectZoneROIEnabled.UseVisualStyleBackColor = true;
            this.chkDetectZoneROIEnabled.CheckedChanged += new System.EventHandler(this.chkDetectZoneROIEnabled_CheckedChanged);
            // 
            // tpAbandon
            // 
            this.tpAbandon.Controls.Add(this.chkAbandonROIEnabled);
            this.tpAbandon.Location = new System.Drawing.Point(4, 27);
            this.tpAbandon.Name = "tpAbandon";
            this.tpAbandon.Padding = new System.Windows.Forms.Padding(3);
            this.tpAbandon.Size = new System.Drawing.Size(546, 129);
            this.tpAbandon.TabIndex = 1;
            this.tpAbandon.Text = "Abandon";
            this.tpAbandon.UseVisualStyleBackColor = true;
            // 
            // chkAbandonROIEnabled
            // 
            this.chkAbandonROIEnabled.AutoSize = true;
            this.chkAbandonROIEnabled.Dock = System.Windows.Forms.DockStyle.Left;
            this.chkAbandonROIEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkAbandonROIEnabled.Name = "chkAbandonROIEnabled";
            this.chkAbandonROIEnabled.Size = new System.Drawing.Size(72, 123);
            this.chkAbandonROIEnabled.TabIndex = 1;
            this.chkAbandonROIEnabled.Text = "Enabled";
            this.chkAbandonROIEnabled.UseVisualStyleBackColor = true;
            this.chkAbandonROIEnabled.CheckedChanged += new System.EventHandler(this.chkAbandonROIEnabled_CheckedChanged);
            // 
            // tpRemoval
            // 
            this.tpRemoval.Controls.Add(this.chkRemovalROIEnabled);
            this.tpRemoval.Controls.Add(this.lblRemovalSensitivityValue);
            this.tpRemoval.Controls.Add(this.lblRemovalSensitivity);
            this.tpRemoval.Controls.Add(this.hsbRemovalSensitivity);
            this.tpRemoval.Location = new System.Drawing.Point(4, 27);
            this.tpRemoval.Name = "tpRemoval";
            this.tpRemoval.Padding = new System.Windows.Forms.Padding(3);
            this.tpRemoval.Size = new System.Drawing.Size(546, 129);
            this.tpRemoval.TabIndex = 2;
            this.tpRemoval.Text = "Removal";
            this.tpRemoval.UseVisualStyleBackColor = true;
            // 
            // chkRemovalROIEnabled
            // 
            this.chkRemovalROIEnabled.AutoSize = true;
            this.chkRemovalROIEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkRemovalROIEnabled.Name = "chkRemovalROIEnabled";
            this.chkRemovalROIEnabled.Size = new System.Drawing.Size(72, 19);
            this.chkRemovalROIEnabled.TabIndex = 3;
            this.chkRemovalROIEnabled.Text = "Enabled";
            this.chkRemovalROIEnabled.UseVisualStyleBackColor = true;
            this.chkRemovalROIEnabled.CheckedChanged += new System.EventHandler(this.chkRemovalROIEnabled_CheckedChanged);
            // 
            // lblRemovalSensitivityValue
            // 
            this.lblRemovalSensitivityValue.AutoSize = true;
            this.lblRemovalSensitivityValue.Location = new System.Drawing.Point(173, 26);
            this.lblRemovalSensitivityValue.Name = "lblRemovalSensitivityValue";
            this.lblRemovalSensitivityValue.Size = new System.Drawing.Size(22, 15);
            this.lblRemovalSensitivityValue.TabIndex = 2;
            this.lblRemovalSensitivityValue.Text = "(1)";
            // 
            // lblRemovalSensitivity
            // 
            this.lblRemovalSensitivity.AutoSize = true;
            this.lblRemovalSensitivity.Location = new System.Drawing.Point(173, 5);
            this.lblRemovalSensitivity.Name = "lblRemovalSensitivity";
            this.lblRemovalSensitivity.Size = new System.Drawing.Size(64, 15);
            this.lblRemovalSensitivity.TabIndex = 1;
            this.lblRemovalSensitivity.Text = "Sensitivity:";
            // 
            // hsbRemovalSensitivity
            // 
            this.hsbRemovalSensitivity.LargeChange = 1;
            this.hsbRemovalSensitivity.Location = new System.Drawing.Point(204, 26);
            this.hsbRemovalSensitivity.Maximum = 5;
            this.hsbRemovalSensitivity.Minimum = 1;
            this.hsbRemovalSensitivity.Name = "hsbRemovalSensitivity";
            this.hsbRemovalSensitivity.Size = new System.Drawing.Size(149, 16);
            this.hsbRemovalSensitivity.TabIndex = 0;
            this.hsbRemovalSensitivity.Value = 1;
            this.hsbRemovalSensitivity.ValueChanged += new System.EventHandler(this.hsbRemovalSensitivity_ValueChanged);
            this.hsbRemovalSensitivity.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbRemovalSensitivity_Scroll);
            // 
            // tpPeopleCounting
            // 
            this.tpPeopleCounting.Controls.Add(this.chkPeopleCountingEnabled);
            this.tpPeopleCounting.Controls.Add(this.lblParallelNumValue);
            this.tpPeopleCounting.Controls.Add(this.lblParallelNum);
            this.tpPeopleCounting.Controls.Add(this.hsbParallNum);
            this.tpPeopleCounting.Location = new System.Drawing.Point(4, 27);
            this.tpPeopleCounting.Name = "tpPeopleCounting";
            this.tpPeopleCounting.Padding = new System.Windows.Forms.Padding(3);
            this.tpPeopleCounting.Size = new System.Drawing.Size(546, 129);
            this.tpPeopleCounting.TabIndex = 4;
            this.tpPeopleCounting.Text = "PeopleCounting";
            this.tpPeopleCounting.UseVisualStyleBackColor = true;
            // 
            // chkPeopleCountingEnabled
            // 
            this.chkPeopleCountingEnabled.AutoSize = true;
            this.chkPeopleCountingEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkPeopleCountingEnabled.Name = "chkPeopleCountingEnabled";
            this.chkPeopleCountingEnabled.Size = new System.Drawing.Size(72, 19);
            this.chkPeopleCountingEnabled.TabIndex = 6;
            this.chkPeopleCountingEnabled.Text = "Enabled";
            this.chkPeopleCountingEnabled.UseVisualStyleBackColor = true;
            this.chkPeopleCountingEnabled.CheckedChanged += new System.EventHandler(this.chkPeopleCountingEnabled_CheckedChanged);
            // 
            // lblParallelNumValue
            // 
            this.lblParallelNumValue.AutoSize = true;
            this.lblParallelNumValue.Location = new System.Drawing.Point(173, 26);
            this.lblParallelNumValue.Name = "lblParallelNumValue";
            this.lblParallelNumValue.Size = new System.Drawing.Size(22, 15);
            this.lblParallelNumValue.TabIndex = 5;
            this.lblParallelNumValue.Text = "(3)";
            // 
            // lblParallelNum
            // 
            this.lblParallelNum.AutoSize = true;
            this.lblParallelNum.Location = new System.Drawing.Point(173, 5);
            this.lblParallelNum.Name = "lblParallelNum";
            this.lblParallelNum.Size = new System.Drawing.Size(82, 15);
            this.lblParallelNum.TabIndex = 4;
            this.lblParallelNum.Text = "Parallel Num:";
            // 
            // hsbParallNum
            // 
            this.hsbParallNum.LargeChange = 1;
            this.hsbParallNum.Location = new System.Drawing.Point(204, 26);
            this.hsbParallNum.Maximum = 5;
            this.hsbParallNum.Minimum = 1;
            this.hsbParallNum.Name = "hsbParallNum";
            this.hsbParallNum.Size = new System.Drawing.Size(149, 16);
            this.hsbParallNum.TabIndex = 3;
            this.hsbParallNum.Value = 3;
            this.hsbParallNum.ValueChanged += new System.EventHandler(this.hsbParallNum_ValueChanged);
            this.hsbParallNum.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbParallNum_Scroll);
            // 
            // tpFighting
            // 
            this.tpFighting.Controls.Add(this.nudHumanHeight);
            this.tpFighting.Controls.Add(this.lblHumanHeight);
            this.tpFighting.Controls.Add(this.nudAlarmInterval);
            this.tpFighting.Controls.Add(this.lblAlarmInterval);
            this.tpFighting.Controls.Add(this.lblFightingSensitivityValue);
            this.tpFighting.Controls.Add(this.lblFightingSensitivity);
            this.tpFighting.Controls.Add(this.hsbFightingSensitivity);
            this.tpFighting.Location = new System.Drawing.Point(4, 27);
            this.tpFighting.Name = "tpFighting";
            this.tpFighting.Padding = new System.Windows.Forms.Padding(3);
            this.tpFighting.Size = new System.Drawing.Size(546, 129);
            this.tpFighting.TabIndex = 5;
            this.tpFighting.Text = "Fighting";
            this.tpFighting.UseVisualStyleBackColor = true;
            // 
            // nudHumanHeight
            // 
            this.nudHumanHeight.Location = new System.Drawing.Point(35, 61);
            this.nudHumanHeight.Maximum = new decimal(new int[] { 120, 0, 0, 0 });
            this.nudHumanHeight.Name = "nudHumanHeight";
            this.nudHumanHeight.Size = new System.Drawing.Size(70, 21);
            this.nudHumanHeight.TabIndex = 9;
            this.nudHumanHeight.Value = new decimal(new int[] { 60, 0, 0, 0 });
            this.nudHumanHeight.ValueChanged += new System.EventHandler(this.nudHumanHeight_ValueChanged);
            // 
            // lblHumanHeight
            // 
            this.lblHumanHeight.AutoSize = true;
            this.lblHumanHeight.Location = new System.Drawing.Point(7, 45);
            this.lblHumanHeight.Name = "lblHumanHeight";
            this.lblHumanHeight.Size = new System.Drawing.Size(88, 15);
            this.lblHumanHeight.TabIndex = 8;
            this.lblHumanHeight.Text = "human Height:";
            // 
            // nudAlarmInterval
            // 
            this.nudAlarmInterval.Location = new System.Drawing.Point(35, 21);
            this.nudAlarmInterval.Maximum = new decimal(new int[] { 600, 0, 0, 0 });
            this.nudAlarmInterval.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            this.nudAlarmInterval.Name = "nudAlarmInterval";
            this.nudAlarmInterval.Size = new System.Drawing.Size(70, 21);
            this.nudAlarmInterval.TabIndex = 7;
            this.nudAlarmInterval.Value = new decimal(new int[] { 5, 0, 0, 0 });
            this.nudAlarmInterval.ValueChanged += new System.EventHandler(this.nudAlarmInterval_ValueChanged);
            // 
            // lblAlarmInterval
            // 
            this.lblAlarmInterval.AutoSize = true;
            this.lblAlarmInterval.Location = new System.Drawing.Point(7, 5);
            this.lblAlarmInterval.Name = "lblAlarmInterval";
            this.lblAlarmInterval.Size = new System.Drawing.Size(84, 15);
            this.lblAlarmInterval.TabIndex = 6;
            this.lblAlarmInterval.Text = "Alarm Interval:";
            // 
            // lblFightingSensitivityValue
            // 
            this.lblFightingSensitivityValue.AutoSize = true;
            this.lblFightingSensitivityValue.Location = new System.Drawing.Point(173, 26);
            this.lblFightingSensitivityValue.Name = "lblFightingSensitivityValue";
            this.lblFightingSensitivityValue.Size = new System.Drawing.Size(22, 15);
            this.lblFightingSensitivityValue.TabIndex = 5;
            this.lblFightingSensitivityValue.Text = "(5)";
            // 
            // lblFightingSensitivity
            // 
            this.lblFightingSensitivity.AutoSize = true;
            this.lblFightingSensitivity.Location = new System.Drawing.Point(173, 5);
            this.lblFightingSensitivity.Name = "lblFightingSensitivity";
            this.lblFightingSensitivity.Size = new System.Drawing.Size(64, 15);
            this.lblFightingSensitivity.TabIndex = 4;
            this.lblFightingSensitivity.Text = "Sensitivity:";
            // 
            // hsbFightingSensitivity
            // 
            this.hsbFightingSensitivity.LargeChange = 1;
            this.hsbFightingSensitivity.Location = new System.Drawing.Point(204, 26);
            this.hsbFightingSensitivity.Maximum = 10;
            this.hsbFightingSensitivity.Minimum = 1;
            this.hsbFightingSensitivity.Name = "hsbFightingSensitivity";
            this.hsbFightingSensitivity.Size = new System.Drawing.Size(149, 16);
            this.hsbFightingSensitivity.TabIndex = 3;
            this.hsbFightingSensitivity.Value = 5;
            this.hsbFightingSensitivity.ValueChanged += new System.EventHandler(this.hsbFightingSensitivity_ValueChanged);
            this.hsbFightingSensitivity.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbFightingSensitivity_Scroll);
            // 
            // tpFall
            // 
            this.tpFall.Controls.Add(this.chkFallEnabled);
            this.tpFall.Controls.Add(this.lblFallSensitivityValue);
            this.tpFall.Controls.Add(this.lblFallSensitivity);
            this.tpFall.Controls.Add(this.hsbFallSensitivity);
            this.tpFall.Location = new System.Drawing.Point(4, 27);
            this.tpFall.Name = "tpFall";
            this.tpFall.Padding = new System.Windows.Forms.Padding(3);
            this.tpFall.Size = new System.Drawing.Size(546, 129);
            this.tpFall.TabIndex = 6;
            this.tpFall.Text = "Fall";
            this.tpFall.UseVisualStyleBackColor = true;
            // 
            // chkFallEnabled
            // 
            this.chkFallEnabled.AutoSize = true;
            this.chkFallEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkFallEnabled.Name = "chkFallEnabled";
            this.chkFallEnabled.Size = new System.Drawing.Size(72, 19);
            this.chkFallEnabled.TabIndex = 9;
            this.chkFallEnabled.Text = "Enabled";
            this.chkFallEnabled.UseVisualStyleBackColor = true;
            this.chkFallEnabled.CheckedChanged += new System.EventHandler(this.chkFallEnabled_CheckedChanged);
            // 
            // lblFallSensitivityValue
            // 
            this.lblFallSensitivityValue.AutoSize = true;
            this.lblFallSensitivityValue.Location = new System.Drawing.Point(173, 26);
            this.lblFallSensitivityValue.Name = "lblFallSensitivityValue";
            this.lblFallSensitivityValue.Size = new System.Drawing.Size(22, 15);
            this.lblFallSensitivityValue.TabIndex = 8;
            this.lblFallSensitivityValue.Text = "(3)";
            // 
            // lblFallSensitivity
            // 
            this.lblFallSensitivity.AutoSize = true;
            this.lblFallSensitivity.Location = new System.Drawing.Point(173, 5);
            this.lblFallSensitivity.Name = "lblFallSensitivity";
            this.lblFallSensitivity.Size = new System.Drawing.Size(64, 15);
            this.lblFallSensitivity.TabIndex = 7;
            this.lblFallSensitivity.Text = "Sensitivity:";
            // 
            // hsbFallSensitivity
            // 
            this.hsbFallSensitivity.LargeChange = 1;
            this.hsbFallSensitivity.Location = new System.Drawing.Point(204, 26);
            this.hsbFallSensitivity.Maximum = 5;
            this.hsbFallSensitivity.Minimum = 1;
            this.hsbFallSensitivity.Name = "hsbFallSensitivity";
            this.hsbFallSensitivity.Size = new System.Drawing.Size(149, 16);
            this.hsbFallSensitivity.TabIndex = 6;
            this.hsbFallSensitivity.Value = 3;
            this.hsbFallSensitivity.ValueChanged += new System.EventHandler(this.hsbFallSensitivity_ValueChanged);
            this.hsbFallSensitivity.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbFallSensitivity_Scroll);
            // 
            // tpLoitering
            // 
            this.tpLoitering.Controls.Add(this.chkLoiteringEnabled);
            this.tpLoitering.Controls.Add(this.nudLoiteringSeconds);
            this.tpLoitering.Controls.Add(this.lblLoiteringSeconds);
            this.tpLoitering.Controls.Add(this.lblLoiteringSensitivityValue);
            this.tpLoitering.Controls.Add(this.lblLoiteringSensitivity);
            this.tpLoitering.Controls.Add(this.hsbLoiteringSensitivity);
            this.tpLoitering.Location = new System.Drawing.Point(4, 27);
            this.tpLoitering.Name = "tpLoitering";
            this.tpLoitering.Padding = new System.Windows.Forms.Padding(3);
            this.tpLoitering.Size = new System.Drawing.Size(546, 129);
            this.tpLoitering.TabIndex = 7;
            this.tpLoitering.Text = "Loitering";
            this.tpLoitering.UseVisualStyleBackColor = true;
            // 
            // chkLoiteringEnabled
            // 
            this.chkLoiteringEnabled.AutoSize = true;
            this.chkLoiteringEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkLoiteringEnabled.Name = "chkLoiteringEnabled";
            this.chkLoiteringEnabled.Size = new System.Drawing.Size(72, 19);
            this.chkLoiteringEnabled.TabIndex = 13;
            this.chkLoiteringEnabled.Text = "Enabled";
            this.chkLoiteringEnabled.UseVisualStyleBackColor = true;
            this.chkLoiteringEnabled.CheckedChanged += new System.EventHandler(this.chkLoiteringEnabled_CheckedChanged);
            // 
            // nudLoiteringSeconds
            // 
            this.nudLoiteringSeconds.Location = new System.Drawing.Point(122, 21);
            this.nudLoiteringSeconds.Maximum = new decimal(new int[] { 900, 0, 0, 0 });
            this.nudLoiteringSeconds.Name = "nudLoiteringSeconds";
            this.nudLoiteringSeconds.Size = new System.Drawing.Size(70, 21);
            this.nudLoiteringSeconds.TabIndex = 12;
            this.nudLoiteringSeconds.Value = new decimal(new int[] { 30, 0, 0, 0 });
            this.nudLoiteringSeconds.ValueChanged += new System.EventHandler(this.nudLoiteringSeconds_ValueChanged);
            // 
            // lblLoiteringSeconds
            // 
            this.lblLoiteringSeconds.AutoSize = true;
            this.lblLoiteringSeconds.Location = new System.Drawing.Point(94, 5);
            this.lblLoiteringSeconds.Name = "lblLoiteringSeconds";
            this.lblLoiteringSeconds.Size = new System.Drawing.Size(56, 15);
            this.lblLoiteringSeconds.TabIndex = 11;
            this.lblLoiteringSeconds.Text = "Seconds";
            // 
            // lblLoiteringSensitivityValue
            // 
            this.lblLoiteringSensitivityValue.AutoSize = true;
            this.lblLoiteringSensitivityValue.Location = new System.Drawing.Point(204, 26);
            this.lblLoiteringSensitivityValue.Name = "lblLoiteringSensitivityValue";
            this.lblLoiteringSensitivityValue.Size = new System.Drawing.Size(22, 15);
            this.lblLoiteringSensitivityValue.TabIndex = 10;
            this.lblLoiteringSensitivityValue.Text = "(3)";
            // 
            // lblLoiteringSensitivity
            // 
            this.lblLoiteringSensitivity.AutoSize = true;
            this.lblLoiteringSensitivity.Location = new System.Drawing.Point(204, 5);
            this.lblLoiteringSensitivity.Name = "lblLoiteringSensitivity";
            this.lblLoiteringSensitivity.Size = new System.Drawing.Size(64, 15);
            this.lblLoiteringSensitivity.TabIndex = 9;
            this.lblLoiteringSensitivity.Text = "Sensitivity:";
            // 
            // hsbLoiteringSensitivity
            // 
            this.hsbLoiteringSensitivity.LargeChange = 1;
            this.hsbLoiteringSensitivity.Location = new System.Drawing.Point(235, 26);
            this.hsbLoiteringSensitivity.Maximum = 5;
            this.hsbLoiteringSensitivity.Minimum = 1;
            this.hsbLoiteringSensitivity.Name = "hsbLoiteringSensitivity";
            this.hsbLoiteringSensitivity.Size = new System.Drawing.Size(149, 16);
            this.hsbLoiteringSensitivity.TabIndex = 8;
            this.hsbLoiteringSensitivity.Value = 3;
            this.hsbLoiteringSensitivity.ValueChanged += new System.EventHandler(this.hsbLoiteringSensitivity_ValueChanged);
            this.hsbLoiteringSensitivity.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbLoiteringSensitivity_Scroll);
            // 
            // tpOccupied
            // 
            this.tpOccupied.Controls.Add(this.tlpOccupiedROISettings);
            this.tpOccupied.Location = new System.Drawing.Point(4, 27);
            this.tpOccupied.Name = "tpOccupied";
            this.tpOccupied.Padding = new System.Windows.Forms.Padding(3);
            this.tpOccupied.Size = new System.Drawing.Size(546, 129);
            this.tpOccupied.TabIndex = 8;
            this.tpOccupied.Text = "Occupied";
            this.tpOccupied.UseVisualStyleBackColor = true;
            // 
            // tlpOccupiedROISettings
            // 
            this.tlpOccupiedROISettings.ColumnCount = 6;
            this.tlpOccupiedROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpOccupiedROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpOccupiedROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpOccupiedROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpOccupiedROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpOccupiedROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedNum, 5, 3);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedNumValue, 4, 3);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedNum, 3, 3);
            this.tlpOccupiedROISettings.Controls.Add(this.chkOccupiedEnabled, 0, 0);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedROIName, 1, 0);
            this.tlpOccupiedROISettings.Controls.Add(this.txtOccupiedROIName, 2, 0);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedThreshold, 0, 2);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedThresholdValue, 1, 2);
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedThreshold, 2, 2);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedFilter, 3, 2);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedFilterValue, 4, 2);
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedFilter, 5, 2);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedCurrent, 3, 0);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedCurrentValue, 5, 0);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedComplex, 0, 3);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedComplexValue, 1, 3);
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedComplex, 2, 3);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedCarFront, 0, 4);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedLicensePlate, 0, 5);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedWheel, 0, 6);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedBackground, 0, 7);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedCarFrontValue, 1, 4);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedLicensePlateValue, 1, 5);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedWheelValue, 1, 6);
            this.tlpOccupiedROISettings.Controls.Add(this.lblOccupiedBackgroundValue, 1, 7);
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedCarFront, 2, 4);
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedLicensePlate, 2, 5);
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedWheel, 2, 6);
            this.tlpOccupiedROISettings.Controls.Add(this.hsbOccupiedBackground, 2, 7);
            this.tlpOccupiedROISettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpOccupiedROISettings.Location = new System.Drawing.Point(3, 3);
            this.tlpOccupiedROISettings.Name = "tlpOccupiedROISettings";
            this.tlpOccupiedROISettings.RowCount = 9;
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpOccupiedROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpOccupiedROISettings.Size = new System.Drawing.Size(540, 123);
            this.tlpOccupiedROISettings.TabIndex = 12;
            // 
            // hsbOccupiedNum
            // 
            this.hsbOccupiedNum.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedNum.LargeChange = 1;
            this.hsbOccupiedNum.Location = new System.Drawing.Point(443, 43);
            this.hsbOccupiedNum.Maximum = 10;
            this.hsbOccupiedNum.Minimum = 1;
            this.hsbOccupiedNum.Name = "hsbOccupiedNum";
            this.hsbOccupiedNum.Size = new System.Drawing.Size(97, 16);
            this.hsbOccupiedNum.TabIndex = 17;
            this.hsbOccupiedNum.Value = 1;
            this.hsbOccupiedNum.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedNum.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // lblOccupiedNumValue
            // 
            this.lblOccupiedNumValue.Location = new System.Drawing.Point(398, 43);
            this.lblOccupiedNumValue.Name = "lblOccupiedNumValue";
            this.lblOccupiedNumValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedNumValue.TabIndex = 16;
            this.lblOccupiedNumValue.Text = "(1)";
            this.lblOccupiedNumValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // lblOccupiedNum
            // 
            this.lblOccupiedNum.AutoSize = true;
            this.lblOccupiedNum.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedNum.Location = new System.Drawing.Point(296, 43);
            this.lblOccupiedNum.Name = "lblOccupiedNum";
            this.lblOccupiedNum.Size = new System.Drawing.Size(96, 16);
            this.lblOccupiedNum.TabIndex = 15;
            this.lblOccupiedNum.Text = "Occupied_Num:";
            // 
            // chkOccupiedEnabled
            // 
            this.chkOccupiedEnabled.AutoSize = true;
            this.chkOccupiedEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkOccupiedEnabled.Name = "chkOccupiedEnabled";
            this.chkOccupiedEnabled.Size = new System.Drawing.Size(72, 19);
            this.chkOccupiedEnabled.TabIndex = 7;
            this.chkOccupiedEnabled.Text = "Enabled";
            this.chkOccupiedEnabled.UseVisualStyleBackColor = true;
            this.chkOccupiedEnabled.CheckedChanged += new System.EventHandler(this.chkOccupiedEnabled_CheckedChanged);
            // 
            // lblOccupiedROIName
            // 
            this.lblOccupiedROIName.AutoSize = true;
            this.lblOccupiedROIName.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedROIName.Location = new System.Drawing.Point(94, 0);
            this.lblOccupiedROIName.Name = "lblOccupiedROIName";
            this.lblOccupiedROIName.Size = new System.Drawing.Size(44, 27);
            this.lblOccupiedROIName.TabIndex = 12;
            this.lblOccupiedROIName.Text = "Name:";
            // 
            // txtOccupiedROIName
            // 
            this.txtOccupiedROIName.Location = new System.Drawing.Point(144, 3);
            this.txtOccupiedROIName.MaxLength = 20;
            this.txtOccupiedROIName.Name = "txtOccupiedROIName";
            this.txtOccupiedROIName.Size = new System.Drawing.Size(146, 21);
            this.txtOccupiedROIName.TabIndex = 13;
            this.txtOccupiedROIName.TextChanged += new System.EventHandler(this.txtOccupiedROIName_TextChanged);
            // 
            // lblOccupiedThreshold
            // 
            this.lblOccupiedThreshold.AutoSize = true;
            this.lblOccupiedThreshold.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedThreshold.Location = new System.Drawing.Point(22, 27);
            this.lblOccupiedThreshold.Name = "lblOccupiedThreshold";
            this.lblOccupiedThreshold.Size = new System.Drawing.Size(66, 16);
            this.lblOccupiedThreshold.TabIndex = 5;
            this.lblOccupiedThreshold.Text = "Threshold:";
            // 
            // lblOccupiedThresholdValue
            // 
            this.lblOccupiedThresholdValue.Location = new System.Drawing.Point(94, 27);
            this.lblOccupiedThresholdValue.Name = "lblOccupiedThresholdValue";
            this.lblOccupiedThresholdValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedThresholdValue.TabIndex = 6;
            this.lblOccupiedThresholdValue.Text = "(70)";
            this.lblOccupiedThresholdValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // hsbOccupiedThreshold
            // 
            this.hsbOccupiedThreshold.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedThreshold.LargeChange = 1;
            this.hsbOccupiedThreshold.Location = new System.Drawing.Point(141, 27);
            this.hsbOccupiedThreshold.Maximum = 255;
            this.hsbOccupiedThreshold.Name = "hsbOccupiedThreshold";
            this.hsbOccupiedThreshold.Size = new System.Drawing.Size(152, 16);
            this.hsbOccupiedThreshold.TabIndex = 4;
            this.hsbOccupiedThreshold.Value = 70;
            this.hsbOccupiedThreshold.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedThreshold.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // lblOccupiedFilter
            // 
            this.lblOccupiedFilter.AutoSize = true;
            this.lblOccupiedFilter.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedFilter.Location = new System.Drawing.Point(355, 27);
            this.lblOccupiedFilter.Name = "lblOccupiedFilter";
            this.lblOccupiedFilter.Size = new System.Drawing.Size(37, 16);
            this.lblOccupiedFilter.TabIndex = 10;
            this.lblOccupiedFilter.Text = "Filter:";
            // 
            // lblOccupiedFilterValue
            // 
            this.lblOccupiedFilterValue.Location = new System.Drawing.Point(398, 27);
            this.lblOccupiedFilterValue.Name = "lblOccupiedFilterValue";
            this.lblOccupiedFilterValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedFilterValue.TabIndex = 6;
            this.lblOccupiedFilterValue.Text = "(0)";
            this.lblOccupiedFilterValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // hsbOccupiedFilter
            // 
            this.hsbOccupiedFilter.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedFilter.LargeChange = 1;
            this.hsbOccupiedFilter.Location = new System.Drawing.Point(443, 27);
            this.hsbOccupiedFilter.Maximum = 5;
            this.hsbOccupiedFilter.Name = "hsbOccupiedFilter";
            this.hsbOccupiedFilter.Size = new System.Drawing.Size(97, 16);
            this.hsbOccupiedFilter.TabIndex = 14;
            this.hsbOccupiedFilter.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedFilter.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // lblOccupiedCurrent
            // 
            this.lblOccupiedCurrent.AutoSize = true;
            this.tlpOccupiedROISettings.SetColumnSpan(this.lblOccupiedCurrent, 2);
            this.lblOccupiedCurrent.Location = new System.Drawing.Point(296, 0);
            this.lblOccupiedCurrent.Name = "lblOccupiedCurrent";
            this.lblOccupiedCurrent.Size = new System.Drawing.Size(84, 15);
            this.lblOccupiedCurrent.TabIndex = 8;
            this.lblOccupiedCurrent.Text = "Current Value:";
            // 
            // lblOccupiedCurrentValue
            // 
            this.lblOccupiedCurrentValue.AutoSize = true;
            this.lblOccupiedCurrentValue.Location = new System.Drawing.Point(446, 0);
            this.lblOccupiedCurrentValue.Name = "lblOccupiedCurrentValue";
            this.lblOccupiedCurrentValue.Size = new System.Drawing.Size(22, 15);
            this.lblOccupiedCurrentValue.TabIndex = 9;
            this.lblOccupiedCurrentValue.Text = "(0)";
            // 
            // lblOccupiedComplex
            // 
            this.lblOccupiedComplex.AutoSize = true;
            this.lblOccupiedComplex.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedComplex.Location = new System.Drawing.Point(29, 43);
            this.lblOccupiedComplex.Name = "lblOccupiedComplex";
            this.lblOccupiedComplex.Size = new System.Drawing.Size(59, 16);
            this.lblOccupiedComplex.TabIndex = 5;
            this.lblOccupiedComplex.Text = "Complex:";
            // 
            // lblOccupiedComplexValue
            // 
            this.lblOccupiedComplexValue.Location = new System.Drawing.Point(94, 43);
            this.lblOccupiedComplexValue.Name = "lblOccupiedComplexValue";
            this.lblOccupiedComplexValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedComplexValue.TabIndex = 6;
            this.lblOccupiedComplexValue.Text = "(100)";
            this.lblOccupiedComplexValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // hsbOccupiedComplex
            // 
            this.hsbOccupiedComplex.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedComplex.LargeChange = 1;
            this.hsbOccupiedComplex.Location = new System.Drawing.Point(141, 43);
            this.hsbOccupiedComplex.Name = "hsbOccupiedComplex";
            this.hsbOccupiedComplex.Size = new System.Drawing.Size(152, 16);
            this.hsbOccupiedComplex.TabIndex = 4;
            this.hsbOccupiedComplex.Value = 100;
            this.hsbOccupiedComplex.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedComplex.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // lblOccupiedCarFront
            // 
            this.lblOccupiedCarFront.AutoSize = true;
            this.lblOccupiedCarFront.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedCarFront.Location = new System.Drawing.Point(31, 59);
            this.lblOccupiedCarFront.Name = "lblOccupiedCarFront";
            this.lblOccupiedCarFront.Size = new System.Drawing.Size(57, 16);
            this.lblOccupiedCarFront.TabIndex = 5;
            this.lblOccupiedCarFront.Text = "Car front:";
            // 
            // lblOccupiedLicensePlate
            // 
            this.lblOccupiedLicensePlate.AutoSize = true;
            this.lblOccupiedLicensePlate.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedLicensePlate.Location = new System.Drawing.Point(3, 75);
            this.lblOccupiedLicensePlate.Name = "lblOccupiedLicensePlate";
            this.lblOccupiedLicensePlate.Size = new System.Drawing.Size(85, 16);
            this.lblOccupiedLicensePlate.TabIndex = 5;
            this.lblOccupiedLicensePlate.Text = "License Plate:";
            // 
            // lblOccupiedWheel
            // 
            this.lblOccupiedWheel.AutoSize = true;
            this.lblOccupiedWheel.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedWheel.Location = new System.Drawing.Point(43, 91);
            this.lblOccupiedWheel.Name = "lblOccupiedWheel";
            this.lblOccupiedWheel.Size = new System.Drawing.Size(45, 16);
            this.lblOccupiedWheel.TabIndex = 5;
            this.lblOccupiedWheel.Text = "Wheel:";
            // 
            // lblOccupiedBackground
            // 
            this.lblOccupiedBackground.AutoSize = true;
            this.lblOccupiedBackground.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblOccupiedBackground.Location = new System.Drawing.Point(12, 107);
            this.lblOccupiedBackground.Name = "lblOccupiedBackground";
            this.lblOccupiedBackground.Size = new System.Drawing.Size(76, 16);
            this.lblOccupiedBackground.TabIndex = 5;
            this.lblOccupiedBackground.Text = "Background:";
            // 
            // lblOccupiedCarFrontValue
            // 
            this.lblOccupiedCarFrontValue.Location = new System.Drawing.Point(94, 59);
            this.lblOccupiedCarFrontValue.Name = "lblOccupiedCarFrontValue";
            this.lblOccupiedCarFrontValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedCarFrontValue.TabIndex = 6;
            this.lblOccupiedCarFrontValue.Text = "(70)";
            this.lblOccupiedCarFrontValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // lblOccupiedLicensePlateValue
            // 
            this.lblOccupiedLicensePlateValue.Location = new System.Drawing.Point(94, 75);
            this.lblOccupiedLicensePlateValue.Name = "lblOccupiedLicensePlateValue";
            this.lblOccupiedLicensePlateValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedLicensePlateValue.TabIndex = 6;
            this.lblOccupiedLicensePlateValue.Text = "(85)";
            this.lblOccupiedLicensePlateValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // lblOccupiedWheelValue
            // 
            this.lblOccupiedWheelValue.Location = new System.Drawing.Point(94, 91);
            this.lblOccupiedWheelValue.Name = "lblOccupiedWheelValue";
            this.lblOccupiedWheelValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedWheelValue.TabIndex = 6;
            this.lblOccupiedWheelValue.Text = "(0)";
            this.lblOccupiedWheelValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // lblOccupiedBackgroundValue
            // 
            this.lblOccupiedBackgroundValue.Location = new System.Drawing.Point(94, 107);
            this.lblOccupiedBackgroundValue.Name = "lblOccupiedBackgroundValue";
            this.lblOccupiedBackgroundValue.Size = new System.Drawing.Size(42, 16);
            this.lblOccupiedBackgroundValue.TabIndex = 6;
            this.lblOccupiedBackgroundValue.Text = "(0)";
            this.lblOccupiedBackgroundValue.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // hsbOccupiedCarFront
            // 
            this.hsbOccupiedCarFront.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedCarFront.LargeChange = 1;
            this.hsbOccupiedCarFront.Location = new System.Drawing.Point(141, 59);
            this.hsbOccupiedCarFront.Name = "hsbOccupiedCarFront";
            this.hsbOccupiedCarFront.Size = new System.Drawing.Size(152, 16);
            this.hsbOccupiedCarFront.TabIndex = 4;
            this.hsbOccupiedCarFront.Value = 70;
            this.hsbOccupiedCarFront.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedCarFront.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // hsbOccupiedLicensePlate
            // 
            this.hsbOccupiedLicensePlate.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedLicensePlate.LargeChange = 1;
            this.hsbOccupiedLicensePlate.Location = new System.Drawing.Point(141, 75);
            this.hsbOccupiedLicensePlate.Name = "hsbOccupiedLicensePlate";
            this.hsbOccupiedLicensePlate.Size = new System.Drawing.Size(152, 16);
            this.hsbOccupiedLicensePlate.TabIndex = 4;
            this.hsbOccupiedLicensePlate.Value = 85;
            this.hsbOccupiedLicensePlate.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedLicensePlate.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // hsbOccupiedWheel
            // 
            this.hsbOccupiedWheel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedWheel.LargeChange = 1;
            this.hsbOccupiedWheel.Location = new System.Drawing.Point(141, 91);
            this.hsbOccupiedWheel.Name = "hsbOccupiedWheel";
            this.hsbOccupiedWheel.Size = new System.Drawing.Size(152, 16);
            this.hsbOccupiedWheel.TabIndex = 4;
            this.hsbOccupiedWheel.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedWheel.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // hsbOccupiedBackground
            // 
            this.hsbOccupiedBackground.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbOccupiedBackground.LargeChange = 1;
            this.hsbOccupiedBackground.Location = new System.Drawing.Point(141, 107);
            this.hsbOccupiedBackground.Name = "hsbOccupiedBackground";
            this.hsbOccupiedBackground.Size = new System.Drawing.Size(152, 16);
            this.hsbOccupiedBackground.TabIndex = 4;
            this.hsbOccupiedBackground.ValueChanged += new System.EventHandler(this.hsbOccupiedParameters_ValueChanged);
            this.hsbOccupiedBackground.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbOccupiedParameters_Scroll);
            // 
            // tpFlame
            // 
            this.tpFlame.Controls.Add(this.tlpFlame);
            this.tpFlame.Location = new System.Drawing.Point(4, 27);
            this.tpFlame.Name = "tpFlame";
            this.tpFlame.Padding = new System.Windows.Forms.Padding(3);
            this.tpFlame.Size = new System.Drawing.Size(546, 129);
            this.tpFlame.TabIndex = 9;
            this.tpFlame.Text = "Flame";
            this.tpFlame.UseVisualStyleBackColor = true;
            // 
            // tlpFlame
            // 
            this.tlpFlame.ColumnCount = 3;
            this.tlpFlame.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpFlame.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpFlame.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpFlame.Controls.Add(this.chkFlameFireEnabled, 0, 0);
            this.tlpFlame.Controls.Add(this.chkFlameSmokeEnabled, 1, 0);
            this.tlpFlame.Controls.Add(this.lblFlameFireRule, 0, 1);
            this.tlpFlame.Controls.Add(this.lblFlameSmokeRule, 0, 2);
            this.tlpFlame.Controls.Add(this.lblFlameDNNSensitivity, 0, 3);
            this.tlpFlame.Controls.Add(this.lblFlameDWTSensitivity, 0, 4);
            this.tlpFlame.Controls.Add(this.lblFlameDNNSensitivityValue, 2, 3);
            this.tlpFlame.Controls.Add(this.lblFlameDWTSensitivityValue, 2, 4);
            this.tlpFlame.Controls.Add(this.cboFlameFireRule, 1, 1);
            this.tlpFlame.Controls.Add(this.cboFlameSmokeRule, 1, 2);
            this.tlpFlame.Controls.Add(this.hsbFlameDNNSensitivity, 1, 3);
            this.tlpFlame.Controls.Add(this.hsbFlameDWTSensitivity, 1, 4);
            this.tlpFlame.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpFlame.Location = new System.Drawing.Point(3, 3);
            this.tlpFlame.Name = "tlpFlame";
            this.tlpFlame.RowCount = 5;
            this.tlpFlame.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tlpFlame.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tlpFlame.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tlpFlame.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tlpFlame.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20F));
            this.tlpFlame.Size = new System.Drawing.Size(540, 123);
            this.tlpFlame.TabIndex = 0;
            // 
            // chkFlameFireEnabled
            // 
            this.chkFlameFireEnabled.AutoSize = true;
            this.chkFlameFireEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkFlameFireEnabled.Name = "chkFlameFireEnabled";
            this.chkFlameFireEnabled.Size = new System.Drawing.Size(96, 18);
            this.chkFlameFireEnabled.TabIndex = 0;
            this.chkFlameFireEnabled.Text = "Fire Enabled";
            this.chkFlameFireEnabled.UseVisualStyleBackColor = true;
            this.chkFlameFireEnabled.CheckedChanged += new System.EventHandler(this.chkFlameOptionsEnabled_CheckedChanged);
            // 
            // chkFlameSmokeEnabled
            // 
            this.chkFlameSmokeEnabled.AutoSize = true;
            this.chkFlameSmokeEnabled.Location = new System.Drawing.Point(105, 3);
            this.chkFlameSmokeEnabled.Name = "chkFlameSmokeEnabled";
            this.chkFlameSmokeEnabled.Size = new System.Drawing.Size(114, 18);
            this.chkFlameSmokeEnabled.TabIndex = 0;
            this.chkFlameSmokeEnabled.Text = "Smoke Enabled";
            this.chkFlameSmokeEnabled.UseVisualStyleBackColor = true;
            this.chkFlameSmokeEnabled.CheckedChanged += new System.EventHandler(this.chkFlameOptionsEnabled_CheckedChanged);
            // 
            // lblFlameFireRule
            // 
            this.lblFlameFireRule.AutoSize = true;
            this.lblFlameFireRule.Location = new System.Drawing.Point(3, 24);
            this.lblFlameFireRule.Name = "lblFlameFireRule";
            this.lblFlameFireRule.Size = new System.Drawing.Size(60, 15);
            this.lblFlameFireRule.TabIndex = 1;
            this.lblFlameFireRule.Text = "Fire Rule:";
            // 
            // lblFlameSmokeRule
            // 
            this.lblFlameSmokeRule.AutoSize = true;
            this.lblFlameSmokeRule.Location = new System.Drawing.Point(3, 48);
            this.lblFlameSmokeRule.Name = "lblFlameSmokeRule";
            this.lblFlameSmokeRule.Size = new System.Drawing.Size(78, 15);
            this.lblFlameSmokeRule.TabIndex = 1;
            this.lblFlameSmokeRule.Text = "Smoke Rule:";
            // 
            // lblFlameDNNSensitivity
            // 
            this.lblFlameDNNSensitivity.AutoSize = true;
            this.lblFlameDNNSensitivity.Location = new System.Drawing.Point(3, 72);
            this.lblFlameDNNSensitivity.Name = "lblFlameDNNSensitivity";
            this.lblFlameDNNSensitivity.Size = new System.Drawing.Size(94, 15);
            this.lblFlameDNNSensitivity.TabIndex = 1;
            this.lblFlameDNNSensitivity.Text = "DNN Sensitivity:";
            // 
            // lblFlameDWTSensitivity
            // 
            this.lblFlameDWTSensitivity.AutoSize = true;
            this.lblFlameDWTSensitivity.Location = new System.Drawing.Point(3, 96);
            this.lblFlameDWTSensitivity.Name = "lblFlameDWTSensitivity";
            this.lblFlameDWTSensitivity.Size = new System.Drawing.Size(94, 15);
            this.lblFlameDWTSensitivity.TabIndex = 1;
            this.lblFlameDWTSensitivity.Text = "DWT Sensitivity:";
            // 
            // lblFlameDNNSensitivityValue
            // 
            this.lblFlameDNNSensitivityValue.AutoSize = true;
            this.lblFlameDNNSensitivityValue.Location = new System.Drawing.Point(515, 72);
            this.lblFlameDNNSensitivityValue.Name = "lblFlameDNNSensitivityValue";
            this.lblFlameDNNSensitivityValue.Size = new System.Drawing.Size(22, 15);
            this.lblFlameDNNSensitivityValue.TabIndex = 1;
            this.lblFlameDNNSensitivityValue.Text = "(4)";
            // 
            // lblFlameDWTSensitivityValue
            // 
            this.lblFlameDWTSensitivityValue.AutoSize = true;
            this.lblFlameDWTSensitivityValue.Location = new System.Drawing.Point(515, 96);
            this.lblFlameDWTSensitivityValue.Name = "lblFlameDWTSensitivityValue";
            this.lblFlameDWTSensitivityValue.Size = new System.Drawing.Size(22, 15);
            this.lblFlameDWTSensitivityValue.TabIndex = 1;
            this.lblFlameDWTSensitivityValue.Text = "(4)";
            // 
            // cboFlameFireRule
            // 
            this.cboFlameFireRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboFlameFireRule.FormattingEnabled = true;
            this.cboFlameFireRule.Location = new System.Drawing.Point(105, 27);
            this.cboFlameFireRule.Name = "cboFlameFireRule";
            this.cboFlameFireRule.Size = new System.Drawing.Size(144, 23);
            this.cboFlameFireRule.TabIndex = 2;
            this.cboFlameFireRule.SelectedIndexChanged += new System.EventHandler(this.cboFlameRules_SelectedIndexChanged);
            // 
            // cboFlameSmokeRule
            // 
            this.cboFlameSmokeRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboFlameSmokeRule.FormattingEnabled = true;
            this.cboFlameSmokeRule.Location = new System.Drawing.Point(105, 51);
            this.cboFlameSmokeRule.Name = "cboFlameSmokeRule";
            this.cboFlameSmokeRule.Size = new System.Drawing.Size(144, 23);
            this.cboFlameSmokeRule.TabIndex = 2;
            this.cboFlameSmokeRule.SelectedIndexChanged += new System.EventHandler(this.cboFlameRules_SelectedIndexChanged);
            // 
            // hsbFlameDNNSensitivity
            // 
            this.hsbFlameDNNSensitivity.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbFlameDNNSensitivity.LargeChange = 1;
            this.hsbFlameDNNSensitivity.Location = new System.Drawing.Point(102, 72);
            this.hsbFlameDNNSensitivity.Maximum = 5;
            this.hsbFlameDNNSensitivity.Minimum = 1;
            this.hsbFlameDNNSensitivity.Name = "hsbFlameDNNSensitivity";
            this.hsbFlameDNNSensitivity.Size = new System.Drawing.Size(410, 24);
            this.hsbFlameDNNSensitivity.TabIndex = 3;
            this.hsbFlameDNNSensitivity.Value = 4;
            this.hsbFlameDNNSensitivity.ValueChanged += new System.EventHandler(this.hsbFlameDNNSensitivity_ValueChanged);
            this.hsbFlameDNNSensitivity.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbFlameSensitivity_Scroll);
            // 
            // hsbFlameDWTSensitivity
            // 
            this.hsbFlameDWTSensitivity.Dock = System.Windows.Forms.DockStyle.Fill;
            this.hsbFlameDWTSensitivity.LargeChange = 1;
            this.hsbFlameDWTSensitivity.Location = new System.Drawing.Point(102, 96);
            this.hsbFlameDWTSensitivity.Maximum = 5;
            this.hsbFlameDWTSensitivity.Minimum = 1;
            this.hsbFlameDWTSensitivity.Name = "hsbFlameDWTSensitivity";
            this.hsbFlameDWTSensitivity.Size = new System.Drawing.Size(410, 27);
            this.hsbFlameDWTSensitivity.TabIndex = 3;
            this.hsbFlameDWTSensitivity.Value = 4;
            this.hsbFlameDWTSensitivity.ValueChanged += new System.EventHandler(this.hsbFlameDWTSensitivity_ValueChanged);
            this.hsbFlameDWTSensitivity.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbFlameSensitivity_Scroll);
            // 
            // tlpROI
            // 
            this.tlpROI.ColumnCount = 1;
            this.tlpROI.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpROI.Controls.Add(this.lblROI, 0, 0);
            this.tlpROI.Controls.Add(this.lstROI, 0, 1);
            this.tlpROI.Controls.Add(this.btnClearPoints, 0, 2);
            this.tlpROI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpROI.Location = new System.Drawing.Point(4, 40);
            this.tlpROI.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.tlpROI.Name = "tlpROI";
            this.tlpROI.RowCount = 3;
            this.tlpROI.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpROI.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpROI.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48F));
            this.tlpROI.Size = new System.Drawing.Size(72, 360);
            this.tlpROI.TabIndex = 10;
            // 
            // lblROI
            // 
            this.lblROI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblROI.Location = new System.Drawing.Point(3, 0);
            this.lblROI.Name = "lblROI";
            this.lblROI.Size = new System.Drawing.Size(66, 20);
            this.lblROI.TabIndex = 0;
            this.lblROI.Text = "ROI";
            this.lblROI.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lstROI
            // 
            this.lstROI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lstROI.FormattingEnabled = true;
            this.lstROI.ItemHeight = 15;
            this.lstROI.Location = new System.Drawing.Point(3, 23);
            this.lstROI.Name = "lstROI";
            this.lstROI.Size = new System.Drawing.Size(66, 274);
            this.lstROI.TabIndex = 1;
            this.lstROI.MouseClick += new System.Windows.Forms.MouseEventHandler(this.lstROI_MouseClick);
            this.lstROI.SelectedIndexChanged += new System.EventHandler(this.lstROI_SelectedIndexChanged);
            // 
            // btnClearPoints
            // 
            this.btnClearPoints.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnClearPoints.Location = new System.Drawing.Point(3, 315);
            this.btnClearPoints.Name = "btnClearPoints";
            this.btnClearPoints.Size = new System.Drawing.Size(66, 42);
            this.btnClearPoints.TabIndex = 2;
            this.btnClearPoints.Text = "Clear Points";
            this.btnClearPoints.UseVisualStyleBackColor = true;
            this.btnClearPoints.Click += new System.EventHandler(this.btnClearPoints_Click);
            // 
            // pnlCurDetection
            // 
            this.tlpMain.SetColumnSpan(this.pnlCurDetection, 2);
            this.pnlCurDetection.Controls.Add(this.cboCurrentDetection);
            this.pnlCurDetection.Controls.Add(this.lblCurrentDetection);
            this.pnlCurDetection.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlCurDetection.Location = new System.Drawing.Point(2, 10);
            this.pnlCurDetection.Margin = new System.Windows.Forms.Padding(2);
            this.pnlCurDetection.Name = "pnlCurDetection";
            this.pnlCurDetection.Size = new System.Drawing.Size(556, 28);
            this.pnlCurDetection.TabIndex = 11;
            // 
            // cboCurrentDetection
            // 
            this.cboCurrentDetection.Dock = System.Windows.Forms.DockStyle.Left;
            this.cboCurrentDetection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboCurrentDetection.Font = new System.Drawing.Font("Arial", 12F);
            this.cboCurrentDetection.FormattingEnabled = true;
            this.cboCurrentDetection.Location = new System.Drawing.Point(138, 0);
            this.cboCurrentDetection.Name = "cboCurrentDetection";
            this.cboCurrentDetection.Size = new System.Drawing.Size(258, 26);
            this.cboCurrentDetection.TabIndex = 1;
            this.cboCurrentDetection.SelectedIndexChanged += new System.EventHandler(this.cboCurrentDetection_SelectedIndexChanged);
            // 
            // lblCurrentDetection
            // 
            this.lblCurrentDetection.AutoSize = true;
            this.lblCurrentDetection.Dock = System.Windows.Forms.DockStyle.Left;
            this.lblCurrentDetection.Font = new System.Drawing.Font("Arial", 12F);
            this.lblCurrentDetection.Location = new System.Drawing.Point(0, 0);
            this.lblCurrentDetection.Name = "lblCurrentDetection";
            this.lblCurrentDetection.Size = new System.Drawing.Size(138, 18);
            this.lblCurrentDetection.TabIndex = 0;
            this.lblCurrentDetection.Text = "Current Detection :";
            // 
            // tlpButton
            // 
            this.tlpButton.ColumnCount = 4;
            this.tlpMain.SetColumnSpan(this.tlpButton, 6);
            this.tlpButton.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpButton.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 64F));
            this.tlpButton.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 64F));
            this.tlpButton.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 64F));
            this.tlpButton.Controls.Add(this.btnApply, 1, 0);
            this.tlpButton.Controls.Add(this.btnCancel, 3, 0);
            this.tlpButton.Controls.Add(this.btnOK, 2, 0);
            this.tlpButton.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpButton.Location = new System.Drawing.Point(3, 641);
            this.tlpButton.Name = "tlpButton";
            this.tlpButton.RowCount = 1;
            this.tlpButton.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpButton.Size = new System.Drawing.Size(1124, 26);
            this.tlpButton.TabIndex = 12;
            // 
            // btnApply
            // 
            this.btnApply.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnApply.Location = new System.Drawing.Point(932, 0);
            this.btnApply.Margin = new System.Windows.Forms.Padding(0);
            this.btnApply.Name = "btnApply";
            this.btnApply.Size = new System.Drawing.Size(64, 26);
            this.btnApply.TabIndex = 1;
            this.btnApply.Text = "&Apply";
            this.btnApply.UseVisualStyleBackColor = true;
            this.btnApply.Click += new System.EventHandler(this.btnApply_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnCancel.Location = new System.Drawing.Point(1060, 0);
            this.btnCancel.Margin = new System.Windows.Forms.Padding(0);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(64, 26);
            this.btnCancel.TabIndex = 0;
            this.btnCancel.Text = "&Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnOK.Location = new System.Drawing.Point(996, 0);
            this.btnOK.Margin = new System.Windows.Forms.Padding(0);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(64, 26);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "&OK";
            this.btnOK.UseVisualStyleBackColor = true;
            // 
            // gbCameraTampering
            // 
            this.tlpMain.SetColumnSpan(this.gbCameraTampering, 5);
            this.gbCameraTampering.Controls.Add(this.chkTamperingEnabled);
            this.gbCameraTampering.Controls.Add(this.lblCameraTamperingSensitivityValue);
            this.gbCameraTampering.Controls.Add(this.lblCameraTamperingSensitivity);
            this.gbCameraTampering.Controls.Add(this.hsbCameraTamperingSensitivity);
            this.gbCameraTampering.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbCameraTampering.Location = new System.Drawing.Point(3, 577);
            this.gbCameraTampering.Name = "gbCameraTampering";
            this.gbCameraTampering.Size = new System.Drawing.Size(1124, 58);
            this.gbCameraTampering.TabIndex = 13;
            this.gbCameraTampering.TabStop = false;
            this.gbCameraTampering.Text = "Camera Tampering";
            // 
            // chkTamperingEnabled
            // 
            this.chkTamperingEnabled.AutoSize = true;
            this.chkTamperingEnabled.Dock = System.Windows.Forms.DockStyle.Left;
            this.chkTamperingEnabled.Location = new System.Drawing.Point(3, 17);
            this.chkTamperingEnabled.Name = "chkTamperingEnabled";
            this.chkTamperingEnabled.Size = new System.Drawing.Size(72, 38);
            this.chkTamperingEnabled.TabIndex = 0;
            this.chkTamperingEnabled.Text = "Enabled";
            this.chkTamperingEnabled.UseVisualStyleBackColor = true;
            this.chkTamperingEnabled.CheckedChanged += new System.EventHandler(this.chkTamperingEnabled_CheckedChanged);
            // 
            // lblCameraTamperingSensitivityValue
            // 
            this.lblCameraTamperingSensitivityValue.AutoSize = true;
            this.lblCameraTamperingSensitivityValue.Location = new System.Drawing.Point(177, 38);
            this.lblCameraTamperingSensitivityValue.Name = "lblCameraTamperingSensitivityValue";
            this.lblCameraTamperingSensitivityValue.Size = new System.Drawing.Size(22, 15);
            this.lblCameraTamperingSensitivityValue.TabIndex = 4;
            this.lblCameraTamperingSensitivityValue.Text = "(5)";
            // 
            // lblCameraTamperingSensitivity
            // 
            this.lblCameraTamperingSensitivity.AutoSize = true;
            this.lblCameraTamperingSensitivity.Location = new System.Drawing.Point(177, 17);
            this.lblCameraTamperingSensitivity.Name = "lblCameraTamperingSensitivity";
            this.lblCameraTamperingSensitivity.Size = new System.Drawing.Size(64, 15);
            this.lblCameraTamperingSensitivity.TabIndex = 3;
            this.lblCameraTamperingSensitivity.Text = "Sensitivity:";
            // 
            // hsbCameraTamperingSensitivity
            // 
            this.hsbCameraTamperingSensitivity.LargeChange = 1;
            this.hsbCameraTamperingSensitivity.Location = new System.Drawing.Point(208, 38);
            this.hsbCameraTamperingSensitivity.Maximum = 10;
            this.hsbCameraTamperingSensitivity.Minimum = 1;
            this.hsbCameraTamperingSensitivity.Name = "hsbCameraTamperingSensitivity";
            this.hsbCameraTamperingSensitivity.Size = new System.Drawing.Size(149, 16);
            this.hsbCameraTamperingSensitivity.TabIndex = 2;
            this.hsbCameraTamperingSensitivity.Value = 5;
            this.hsbCameraTamperingSensitivity.ValueChanged += new System.EventHandler(this.hsbCameraTamperingSensitivity_ValueChanged);
            this.hsbCameraTamperingSensitivity.Scroll += new System.Windows.Forms.ScrollEventHandler(this.hsbCameraTamperingSensitivity_Scroll);
            // 
            // lblLPRSettings
            // 
            this.lblLPRSettings.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.lblLPRSettings.AutoSize = true;
            this.lblLPRSettings.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold);
            this.lblLPRSettings.Location = new System.Drawing.Point(643, 14);
            this.lblLPRSettings.Name = "lblLPRSettings";
            this.lblLPRSettings.Size = new System.Drawing.Size(42, 19);
            this.lblLPRSettings.TabIndex = 16;
            this.lblLPRSettings.Text = "LPR";
            // 
            // tlpLPRROISettings
            // 
            this.tlpLPRROISettings.ColumnCount = 3;
            this.tlpLPRROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpLPRROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tlpLPRROISettings.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpLPRROISettings.Controls.Add(this.txtLPRROIName, 2, 0);
            this.tlpLPRROISettings.Controls.Add(this.lblLPRROIName, 1, 0);
            this.tlpLPRROISettings.Controls.Add(this.chkLPRROIEnabled, 0, 0);
            this.tlpLPRROISettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpLPRROISettings.Location = new System.Drawing.Point(643, 411);
            this.tlpLPRROISettings.Name = "tlpLPRROISettings";
            this.tlpLPRROISettings.RowCount = 1;
            this.tlpLPRROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpLPRROISettings.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpLPRROISettings.Size = new System.Drawing.Size(474, 160);
            this.tlpLPRROISettings.TabIndex = 17;
            // 
            // txtLPRROIName
            // 
            this.txtLPRROIName.Location = new System.Drawing.Point(131, 3);
            this.txtLPRROIName.MaxLength = 20;
            this.txtLPRROIName.Name = "txtLPRROIName";
            this.txtLPRROIName.Size = new System.Drawing.Size(146, 21);
            this.txtLPRROIName.TabIndex = 14;
            this.txtLPRROIName.Visible = false;
            this.txtLPRROIName.TextChanged += new System.EventHandler(this.txtLPRROIName_TextChanged);
            // 
            // lblLPRROIName
            // 
            this.lblLPRROIName.AutoSize = true;
            this.lblLPRROIName.Dock = System.Windows.Forms.DockStyle.Right;
            this.lblLPRROIName.Location = new System.Drawing.Point(81, 0);
            this.lblLPRROIName.Name = "lblLPRROIName";
            this.lblLPRROIName.Size = new System.Drawing.Size(44, 160);
            this.lblLPRROIName.TabIndex = 13;
            this.lblLPRROIName.Text = "Name:";
            this.lblLPRROIName.Visible = false;
            // 
            // chkLPRROIEnabled
            // 
            this.chkLPRROIEnabled.AutoSize = true;
            this.chkLPRROIEnabled.Location = new System.Drawing.Point(3, 3);
            this.chkLPRROIEnabled.Name = "chkLPRROIEnabled";
            this.chkLPRROIEnabled.Size = new System.Drawing.Size(72, 19);
            this.chkLPRROIEnabled.TabIndex = 1;
            this.chkLPRROIEnabled.Text = "Enabled";
            this.chkLPRROIEnabled.UseVisualStyleBackColor = true;
            this.chkLPRROIEnabled.CheckedChanged += new System.EventHandler(this.chkLPRROIEnabled_CheckedChanged);
            // 
            // frmIVSSetup
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(1130, 670);
            this.ControlBox = false;
            this.Controls.Add(this.tlpMain);
            this.Font = new System.Drawing.Font("Arial", 9F);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(1140, 720);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(1140, 680);
            this.Name = "frmIVSSetup";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "IVS Setup";
            this.Resize += new System.EventHandler(this.frmIVSSetup_Resize);
            this.tlpMain.ResumeLayout(false);
            this.tlpMain.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picView1)).EndInit();
            this.tlpROI1.ResumeLayout(false);
            this.pnlMainItems.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picView)).EndInit();
            this.tabMainItems.ResumeLayout(false);
            this.tpDetectionZone.ResumeLayout(false);
            this.tpDetectionZone.PerformLayout();
            this.tpAbandon.ResumeLayout(false);
            this.tpAbandon.PerformLayout();
            this.tpRemoval.ResumeLayout(false);
            this.tpRemoval.PerformLayout();
            this.tpPeopleCounting.ResumeLayout(false);
            this.tpPeopleCounting.PerformLayout();
            this.tpFighting.ResumeLayout(false);
            this.tpFighting.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudHumanHeight)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudAlarmInterval)).EndInit();
            this.tpFall.ResumeLayout(false);
            this.tpFall.PerformLayout();
            this.tpLoitering.ResumeLayout(false);
            this.tpLoitering.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudLoiteringSeconds)).EndInit();
            this.tpOccupied.ResumeLayout(false);
            this.tlpOccupiedROISettings.ResumeLayout(false);
            this.tlpOccupiedROISettings.PerformLayout();
            this.tpFlame.ResumeLayout(false);
            this.tlpFlame.ResumeLayout(false);
            this.tlpFlame.PerformLayout();
            this.tlpROI.ResumeLayout(false);
            this.pnlCurDetection.ResumeLayout(false);
            this.pnlCurDetection.PerformLayout();
            this.tlpButton.ResumeLayout(false);
            this.gbCameraTampering.ResumeLayout(false);
            this.gbCameraTampering.PerformLayout();
            this.tlpLPRROISettings.ResumeLayout(false);
            this.tlpLPRROISettings.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tlpMain;
        private System.Windows.Forms.Panel pnlMainItems;
        private System.Windows.Forms.RadioButton rbRemoval;
        private System.Windows.Forms.RadioButton rbAbandon;
        private System.Windows.Forms.RadioButton rbDetectionZone;
        private System.Windows.Forms.TabControl tabMainItems;
        private System.Windows.Forms.TabPage tpDetectionZone;
        private System.Windows.Forms.TabPage tpAbandon;
        private System.Windows.Forms.TabPage tpRemoval;
        private System.Windows.Forms.TableLayoutPanel tlpROI;
        private System.Windows.Forms.Label lblROI;
        private System.Windows.Forms.Label lblRemovalSensitivity;
        private System.Windows.Forms.HScrollBar hsbRemovalSensitivity;
        private System.Windows.Forms.ListBox lstROI;
        private System.Windows.Forms.Label lblRemovalSensitivityValue;
        private System.Windows.Forms.CheckBox chkTamperingEnabled;
        private System.Windows.Forms.Panel pnlCurDetection;
        private System.Windows.Forms.ComboBox cboCurrentDetection;
        private System.Windows.Forms.Label lblCurrentDetection;
        private System.Windows.Forms.Button btnClearPoints;
        private System.Windows.Forms.TableLayoutPanel tlpButton;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.CheckBox chkDetectZoneROIEnabled;
        private System.Windows.Forms.CheckBox chkAbandonROIEnabled;
        private System.Windows.Forms.CheckBox chkRemovalROIEnabled;
        private System.Windows.Forms.CheckBox chkLPRROIEnabled;
        private System.Windows.Forms.Label lblCameraTamperingSensitivity;
        private System.Windows.Forms.HScrollBar hsbCameraTamperingSensitivity;
        private System.Windows.Forms.Label lblCameraTamperingSensitivityValue;
        private System.Windows.Forms.GroupBox gbCameraTampering;
        private System.Windows.Forms.TabPage tpPeopleCounting;
        private System.Windows.Forms.Label lblParallelNumValue;
        private System.Windows.Forms.Label lblParallelNum;
        private System.Windows.Forms.HScrollBar hsbParallNum;
        private System.Windows.Forms.TabPage tpFighting;
        private System.Windows.Forms.NumericUpDown nudAlarmInterval;
        private System.Windows.Forms.Label lblAlarmInterval;
        private System.Windows.Forms.Label lblFightingSensitivityValue;
        private System.Windows.Forms.Label lblFightingSensitivity;
        private System.Windows.Forms.HScrollBar hsbFightingSensitivity;
        private System.Windows.Forms.NumericUpDown nudHumanHeight;
        private System.Windows.Forms.Label lblHumanHeight;
        private System.Windows.Forms.TabPage tpFall;
        private System.Windows.Forms.Label lblFallSensitivityValue;
        private System.Windows.Forms.Label lblFallSensitivity;
        private System.Windows.Forms.HScrollBar hsbFallSensitivity;
        private System.Windows.Forms.TabPage tpLoitering;
        private System.Windows.Forms.NumericUpDown nudLoiteringSeconds;
        private System.Windows.Forms.Label lblLoiteringSeconds;
        private System.Windows.Forms.Label lblLoiteringSensitivityValue;
        private System.Windows.Forms.Label lblLoiteringSensitivity;
        private System.Windows.Forms.HScrollBar hsbLoiteringSensitivity;
        private System.Windows.Forms.RadioButton rbLoitering;
        private System.Windows.Forms.RadioButton rbFall;
        private System.Windows.Forms.RadioButton rbFighting;
        private System.Windows.Forms.RadioButton rbPeopleCounting;
        private System.Windows.Forms.CheckBox chkPeopleCountingEnabled;
        private System.Windows.Forms.CheckBox chkFallEnabled;
        private System.Windows.Forms.CheckBox chkLoiteringEnabled;
        private System.Windows.Forms.TabPage tpOccupied;
        private System.Windows.Forms.CheckBox chkOccupiedEnabled;
        private System.Windows.Forms.Label lblOccupiedThresholdValue;
        private System.Windows.Forms.Label lblOccupiedThreshold;
        private System.Windows.Forms.HScrollBar hsbOccupiedThreshold;
        private System.Windows.Forms.Label lblOccupiedCurrentValue;
        private System.Windows.Forms.Label lblOccupiedCurrent;
        private System.Windows.Forms.RadioButton rbOccupied;
        private System.Windows.Forms.Label lblOccupiedFilter;
        private System.Windows.Forms.TableLayoutPanel tlpROI1;
        private System.Windows.Forms.Label lblROI1;
        private System.Windows.Forms.ListBox lstROI1;
        private System.Windows.Forms.Button btnClearPoints1;
        private System.Windows.Forms.Label lblLPRSettings;
        private System.Windows.Forms.TableLayoutPanel tlpOccupiedROISettings;
        private System.Windows.Forms.Label lblOccupiedROIName;
        private System.Windows.Forms.TextBox txtOccupiedROIName;
        private System.Windows.Forms.Label lblOccupiedFilterValue;
        private System.Windows.Forms.HScrollBar hsbOccupiedFilter;
        private System.Windows.Forms.Label lblOccupiedComplex;
        private System.Windows.Forms.Label lblOccupiedComplexValue;
        private System.Windows.Forms.HScrollBar hsbOccupiedComplex;
        private System.Windows.Forms.Label lblOccupiedCarFront;
        private System.Windows.Forms.Label lblOccupiedLicensePlate;
        private System.Windows.Forms.Label lblOccupiedWheel;
        private System.Windows.Forms.Label lblOccupiedBackground;
        private System.Windows.Forms.Label lblOccupiedCarFrontValue;
        private System.Windows.Forms.Label lblOccupiedLicensePlateValue;
        private System.Windows.Forms.Label lblOccupiedWheelValue;
        private System.Windows.Forms.Label lblOccupiedBackgroundValue;
        private System.Windows.Forms.HScrollBar hsbOccupiedCarFront;
        private System.Windows.Forms.HScrollBar hsbOccupiedLicensePlate;
        private System.Windows.Forms.HScrollBar hsbOccupiedWheel;
        private System.Windows.Forms.HScrollBar hsbOccupiedBackground;
        private System.Windows.Forms.TableLayoutPanel tlpLPRROISettings;
        private System.Windows.Forms.TextBox txtLPRROIName;
        private System.Windows.Forms.Label lblLPRROIName;
        private System.Windows.Forms.PictureBox picView;
        private System.Windows.Forms.PictureBox picView1;
        private System.Windows.Forms.Button btnApply;
        private System.Windows.Forms.TabPage tpFlame;
        private System.Windows.Forms.TableLayoutPanel tlpFlame;
        private System.Windows.Forms.CheckBox chkFlameFireEnabled;
        private System.Windows.Forms.CheckBox chkFlameSmokeEnabled;
        private System.Windows.Forms.Label lblFlameFireRule;
        private System.Windows.Forms.Label lblFlameSmokeRule;
        private System.Windows.Forms.Label lblFlameDNNSensitivity;
        private System.Windows.Forms.Label lblFlameDWTSensitivity;
        private System.Windows.Forms.Label lblFlameDNNSensitivityValue;
        private System.Windows.Forms.Label lblFlameDWTSensitivityValue;
        private System.Windows.Forms.ComboBox cboFlameFireRule;
        private System.Windows.Forms.ComboBox cboFlameSmokeRule;
        private System.Windows.Forms.HScrollBar hsbFlameDNNSensitivity;
        private System.Windows.Forms.HScrollBar hsbFlameDWTSensitivity;
        private System.Windows.Forms.RadioButton rbFlame;
        private System.Windows.Forms.HScrollBar hsbOccupiedNum;
        private System.Windows.Forms.Label lblOccupiedNumValue;
        private System.Windows.Forms.Label lblOccupiedNum;
    }
}
