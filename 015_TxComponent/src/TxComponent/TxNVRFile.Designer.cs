namespace TxComponent
{
    partial class TxNVRFile
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            //若關閉CamNVR視窗，CamNVR要通知Client先暫停取檔，然後釋放錄影
            Release();

            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.tlpDisplay = new System.Windows.Forms.TableLayoutPanel();
            this.tplToolBar = new System.Windows.Forms.TableLayoutPanel();
            this.sliderTime = new TxComponent.TxSliderBar(this.components);
            this.btnForward = new System.Windows.Forms.Button();
            this.btnBackward = new System.Windows.Forms.Button();
            this.btnPlay = new System.Windows.Forms.Button();
            this.btnStop = new System.Windows.Forms.Button();
            this.btnPause = new System.Windows.Forms.Button();
            this.pnlDisplay = new System.Windows.Forms.Panel();
            this.picAlarmMotion = new System.Windows.Forms.PictureBox();
            this.picAlarmSensor = new System.Windows.Forms.PictureBox();
            this.lblSelect = new System.Windows.Forms.Label();
            this.lblSeekTime = new System.Windows.Forms.Label();
            this.picDisplay = new System.Windows.Forms.PictureBox();
            this.cmsMain = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.cms_PB_Play = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_PlayBackward = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Pause = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Stop = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Seek = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Seek_VF = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Seek_VB = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Seek_NextFrame = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Seek_PreFrame = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Speed = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Speed_1 = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Speed_2 = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Speed_4 = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Speed_8 = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Stream = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Stream_Master = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PB_Stream_Slave = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.cms_Show = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_Show_DeviceName = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_Show_Stream = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_Show_FPS = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_Show_RecTime = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_PlaybackBar = new System.Windows.Forms.ToolStripMenuItem();
            this.cms_AviExportStart = new System.Windows.Forms.ToolStripMenuItem();
            this.cmsAviExportStartToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.timerRender = new System.Windows.Forms.Timer(this.components);
            this.timerDraw = new System.Windows.Forms.Timer(this.components);
            this.tlpDisplay.SuspendLayout();
            this.tplToolBar.SuspendLayout();
            this.pnlDisplay.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmMotion)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmSensor)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDisplay)).BeginInit();
            this.cmsMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // tlpDisplay
            // 
            this.tlpDisplay.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(227)))), ((int)(((byte)(239)))), ((int)(((byte)(255)))));
            this.tlpDisplay.ColumnCount = 1;
            this.tlpDisplay.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpDisplay.Controls.Add(this.tplToolBar, 0, 1);
            this.tlpDisplay.Controls.Add(this.pnlDisplay, 0, 0);
            this.tlpDisplay.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpDisplay.Location = new System.Drawing.Point(0, 0);
            this.tlpDisplay.Margin = new System.Windows.Forms.Padding(0);
            this.tlpDisplay.Name = "tlpDisplay";
            this.tlpDisplay.RowCount = 2;
            this.tlpDisplay.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpDisplay.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpDisplay.Size = new System.Drawing.Size(230, 195);
            this.tlpDisplay.TabIndex = 27;
            // 
            // tplToolBar
            // 
            this.tplToolBar.BackgroundImage = global::TxComponent.Properties.Resources.VBar;
            this.tplToolBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.tplToolBar.ColumnCount = 6;
            this.tplToolBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tplToolBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tplToolBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tplToolBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tplToolBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24F));
            this.tplToolBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tplToolBar.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tplToolBar.Controls.Add(this.sliderTime, 5, 0);
            this.tplToolBar.Controls.Add(this.btnForward, 4, 0);
            this.tplToolBar.Controls.Add(this.btnBackward, 0, 0);
            this.tplToolBar.Controls.Add(this.btnPlay, 1, 0);
            this.tplToolBar.Controls.Add(this.btnStop, 3, 0);
            this.tplToolBar.Controls.Add(this.btnPause, 2, 0);
            this.tplToolBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tplToolBar.Location = new System.Drawing.Point(0, 175);
            this.tplToolBar.Margin = new System.Windows.Forms.Padding(0);
            this.tplToolBar.Name = "tplToolBar";
            this.tplToolBar.RowCount = 1;
            this.tplToolBar.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tplToolBar.Size = new System.Drawing.Size(230, 20);
            this.tplToolBar.TabIndex = 0;
            // 
            // sliderTime
            // 
            this.sliderTime.BackColor = System.Drawing.Color.Transparent;
            this.sliderTime.BorderColor = System.Drawing.Color.Transparent;
            this.sliderTime.Dock = System.Windows.Forms.DockStyle.Fill;
            this.sliderTime.Enabled = false;
            this.sliderTime.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.sliderTime.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(123)))), ((int)(((byte)(125)))), ((int)(((byte)(123)))));
            this.sliderTime.IndentHeight = 6;
            this.sliderTime.IndentWidth = 4;
            this.sliderTime.LargeChange = ((uint)(10u));
            this.sliderTime.Location = new System.Drawing.Point(120, 0);
            this.sliderTime.Margin = new System.Windows.Forms.Padding(0);
            this.sliderTime.Maximum = 10;
            this.sliderTime.Minimum = 0;
            this.sliderTime.Name = "sliderTime";
            this.sliderTime.Size = new System.Drawing.Size(110, 24);
            this.sliderTime.TabIndex = 34;
            this.sliderTime.TextTickStyle = System.Windows.Forms.TickStyle.None;
            this.sliderTime.TickColor = System.Drawing.Color.YellowGreen;
            this.sliderTime.TickHeight = 1;
            this.sliderTime.TickStyle = System.Windows.Forms.TickStyle.None;
            this.sliderTime.TrackerColor = System.Drawing.Color.Chartreuse;
            this.sliderTime.TrackerSize = new System.Drawing.Size(12, 12);
            this.sliderTime.TrackLineColor = System.Drawing.Color.Silver;
            this.sliderTime.TrackLineHeight = 3;
            this.sliderTime.Value = 0;
            this.sliderTime.ValueChanged += new TxComponent.ValueChangedHandler(this.sliderTime_ValueChanged);
            this.sliderTime.MouseDown += new System.Windows.Forms.MouseEventHandler(this.sliderTime_MouseDown);
            this.sliderTime.MouseUp += new System.Windows.Forms.MouseEventHandler(this.sliderTime_MouseUp);
            // 
            // btnForward
            // 
            this.btnForward.BackColor = System.Drawing.Color.Transparent;
            this.btnForward.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnForward.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro;
            this.btnForward.FlatAppearance.BorderSize = 0;
            this.btnForward.FlatAppearance.CheckedBackColor = System.Drawing.Color.White;
            this.btnForward.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnForward.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnForward.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnForward.Image = global::TxComponent.Properties.Resources.g_PFF;
            this.btnForward.Location = new System.Drawing.Point(96, 0);
            this.btnForward.Margin = new System.Windows.Forms.Padding(0);
            this.btnForward.Name = "btnForward";
            this.btnForward.Size = new System.Drawing.Size(24, 20);
            this.btnForward.TabIndex = 33;
            this.btnForward.UseVisualStyleBackColor = false;
            this.btnForward.Click += new System.EventHandler(this.btnForward_Click);
            // 
            // btnBackward
            // 
            this.btnBackward.BackColor = System.Drawing.Color.Transparent;
            this.btnBackward.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnBackward.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro;
            this.btnBackward.FlatAppearance.BorderSize = 0;
            this.btnBackward.FlatAppearance.CheckedBackColor = System.Drawing.Color.White;
            this.btnBackward.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnBackward.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnBackward.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnBackward.Image = global::TxComponent.Properties.Resources.g_PFB;
            this.btnBackward.Location = new System.Drawing.Point(0, 0);
            this.btnBackward.Margin = new System.Windows.Forms.Padding(0);
            this.btnBackward.Name = "btnBackward";
            this.btnBackward.Size = new System.Drawing.Size(24, 20);
            this.btnBackward.TabIndex = 29;
            this.btnBackward.UseVisualStyleBackColor = false;
            this.btnBackward.Click += new System.EventHandler(this.btnBackward_Click);
            // 
            // btnPlay
            // 
            this.btnPlay.BackColor = System.Drawing.Color.Transparent;
            this.btnPlay.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnPlay.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro;
            this.btnPlay.FlatAppearance.BorderSize = 0;
            this.btnPlay.FlatAppearance.CheckedBackColor = System.Drawing.Color.White;
            this.btnPlay.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPlay.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPlay.Image = global::TxComponent.Properties.Resources.g_PF;
            this.btnPlay.Location = new System.Drawing.Point(24, 0);
            this.btnPlay.Margin = new System.Windows.Forms.Padding(0);
            this.btnPlay.Name = "btnPlay";
            this.btnPlay.Size = new System.Drawing.Size(24, 20);
            this.btnPlay.TabIndex = 30;
            this.btnPlay.UseVisualStyleBackColor = false;
            this.btnPlay.Click += new System.EventHandler(this.btnPlay_Click);
            // 
            // btnStop
            // 
            this.btnStop.BackColor = System.Drawing.Color.Transparent;
            this.btnStop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnStop.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro;
            this.btnStop.FlatAppearance.BorderSize = 0;
            this.btnStop.FlatAppearance.CheckedBackColor = System.Drawing.Color.White;
            this.btnStop.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnStop.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnStop.Image = global::TxComponent.Properties.Resources.g_STOP;
            this.btnStop.Location = new System.Drawing.Point(72, 0);
            this.btnStop.Margin = new System.Windows.Forms.Padding(0);
            this.btnStop.Name = "btnStop";
            this.btnStop.Size = new System.Drawing.Size(24, 20);
            this.btnStop.TabIndex = 32;
            this.btnStop.UseVisualStyleBackColor = false;
            this.btnStop.Click += new System.EventHandler(this.btnStop_Click);
            // 
            // btnPause
            // 
            this.btnPause.BackColor = System.Drawing.Color.Transparent;
            this.btnPause.Dock = System.Windows.Forms.DockStyle.Fill;
            this.btnPause.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro;
            this.btnPause.FlatAppearance.BorderSize = 0;
            this.btnPause.FlatAppearance.CheckedBackColor = System.Drawing.Color.White;
            this.btnPause.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPause.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnPause.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPause.Image = global::TxComponent.Properties.Resources.g_PAUSE;
            this.btnPause.Location = new System.Drawing.Point(48, 0);
            this.btnPause.Margin = new System.Windows.Forms.Padding(0);
            this.btnPause.Name = "btnPause";
            this.btnPause.Size = new System.Drawing.Size(24, 20);
            this.btnPause.TabIndex = 31;
            this.btnPause.UseVisualStyleBackColor = false;
            this.btnPause.Click += new System.EventHandler(this.btnPause_Click);
            // 
            // pnlDisplay
            // 
            this.pnlDisplay.Controls.Add(this.picAlarmMotion);
            this.pnlDisplay.Controls.Add(this.picAlarmSensor);
            this.pnlDisplay.Controls.Add(this.lblSelect);
            this.pnlDisplay.Controls.Add(this.lblSeekTime);
            this.pnlDisplay.Controls.Add(this.picDisplay);
            this.pnlDisplay.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlDisplay.Location = new System.Drawing.Point(0, 0);
            this.pnlDisplay.Margin = new System.Windows.Forms.Padding(0);
            this.pnlDisplay.Name = "pnlDisplay";
            this.pnlDisplay.Size = new System.Drawing.Size(230, 175);
            this.pnlDisplay.TabIndex = 29;
            // 
            // picAlarmMotion
            // 
            this.picAlarmMotion.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(227)))), ((int)(((byte)(239)))), ((int)(((byte)(255)))));
            this.picAlarmMotion.BackgroundImage = global::TxComponent.Properties.Resources.alarm_Motion;
            this.picAlarmMotion.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.picAlarmMotion.Location = new System.Drawing.Point(0, 0);
            this.picAlarmMotion.Margin = new System.Windows.Forms.Padding(0);
            this.picAlarmMotion.Name = "picAlarmMotion";
            this.picAlarmMotion.Size = new System.Drawing.Size(24, 24);
            this.picAlarmMotion.TabIndex = 38;
            this.picAlarmMotion.TabStop = false;
            // 
            // picAlarmSensor
            // 
            this.picAlarmSensor.BackgroundImage = global::TxComponent.Properties.Resources.alarm_Sensor;
            this.picAlarmSensor.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.picAlarmSensor.Location = new System.Drawing.Point(24, 0);
            this.picAlarmSensor.Margin = new System.Windows.Forms.Padding(0);
            this.picAlarmSensor.Name = "picAlarmSensor";
            this.picAlarmSensor.Size = new System.Drawing.Size(24, 24);
            this.picAlarmSensor.TabIndex = 37;
            this.picAlarmSensor.TabStop = false;
            // 
            // lblSelect
            // 
            this.lblSelect.BackColor = System.Drawing.Color.Lime;
            this.lblSelect.Location = new System.Drawing.Point(49, 37);
            this.lblSelect.Name = "lblSelect";
            this.lblSelect.Size = new System.Drawing.Size(100, 41);
            this.lblSelect.TabIndex = 36;
            this.lblSelect.Text = "選取框框";
            this.lblSelect.Visible = false;
            // 
            // lblSeekTime
            // 
            this.lblSeekTime.AutoSize = true;
            this.lblSeekTime.BackColor = System.Drawing.Color.Black;
            this.lblSeekTime.ForeColor = System.Drawing.Color.Lime;
            this.lblSeekTime.Location = new System.Drawing.Point(49, 111);
            this.lblSeekTime.Name = "lblSeekTime";
            this.lblSeekTime.Size = new System.Drawing.Size(104, 12);
            this.lblSeekTime.TabIndex = 35;
            this.lblSeekTime.Text = "2010/10/19 18:00:00";
            this.lblSeekTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lblSeekTime.Visible = false;
            // 
            // picDisplay
            // 
            this.picDisplay.BackColor = System.Drawing.Color.Black;
            this.picDisplay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.picDisplay.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picDisplay.Location = new System.Drawing.Point(0, 0);
            this.picDisplay.Margin = new System.Windows.Forms.Padding(0);
            this.picDisplay.Name = "picDisplay";
            this.picDisplay.Size = new System.Drawing.Size(230, 175);
            this.picDisplay.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.picDisplay.TabIndex = 32;
            this.picDisplay.TabStop = false;
            this.picDisplay.Tag = "0";
            this.picDisplay.DoubleClick += new System.EventHandler(this.picDisplay_DoubleClick);
            this.picDisplay.MouseMove += new System.Windows.Forms.MouseEventHandler(this.picDisplay_MouseMove);
            this.picDisplay.Click += new System.EventHandler(this.picDisplay_Click);
            this.picDisplay.Resize += new System.EventHandler(this.picDisplay_Resize);
            // 
            // cmsMain
            // 
            this.cmsMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cms_PB_Play,
            this.cms_PB_PlayBackward,
            this.cms_PB_Pause,
            this.cms_PB_Stop,
            this.cms_PB_Seek,
            this.cms_PB_Speed,
            this.cms_PB_Stream,
            this.toolStripSeparator1,
            this.cms_Show,
            this.cms_PlaybackBar,
            this.cms_AviExportStart,
            this.cmsAviExportStartToolStripMenuItem});
            this.cmsMain.Name = "cmsMain";
            this.cmsMain.Size = new System.Drawing.Size(161, 252);
            // 
            // cms_PB_Play
            // 
            this.cms_PB_Play.Name = "cms_PB_Play";
            this.cms_PB_Play.Size = new System.Drawing.Size(160, 22);
            this.cms_PB_Play.Text = "Play";
            this.cms_PB_Play.Click += new System.EventHandler(this.cms_PB_Play_Click);
            // 
            // cms_PB_PlayBackward
            // 
            this.cms_PB_PlayBackward.Name = "cms_PB_PlayBackward";
            this.cms_PB_PlayBackward.Size = new System.Drawing.Size(160, 22);
            this.cms_PB_PlayBackward.Text = "Play Backward";
            this.cms_PB_PlayBackward.Click += new System.EventHandler(this.cms_PB_PlayBackward_Click);
            // 
            // cms_PB_Pause
            // 
            this.cms_PB_Pause.Name = "cms_PB_Pause";
            this.cms_PB_Pause.Size = new System.Drawing.Size(160, 22);
            this.cms_PB_Pause.Text = "Pause";
            this.cms_PB_Pause.Click += new System.EventHandler(this.cms_PB_Pause_Click);
            // 
            // cms_PB_Stop
            // 
            this.cms_PB_Stop.Name = "cms_PB_Stop";
            this.cms_PB_Stop.Size = new System.Drawing.Size(160, 22);
            this.cms_PB_Stop.Text = "Stop";
            this.cms_PB_Stop.Click += new System.EventHandler(this.cms_PB_Stop_Click);
            // 
            // cms_PB_Seek
            // 
            this.cms_PB_Seek.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cms_PB_Seek_VF,
            this.cms_PB_Seek_VB,
            this.cms_PB_Seek_NextFrame,
            this.cms_PB_Seek_PreFrame});
            this.cms_PB_Seek.Name = "cms_PB_Seek";
            this.cms_PB_Seek.Size = new System.Drawing.Size(160, 22);
            this.cms_PB_Seek.Text = "Seek";
            // 
            // cms_PB_Seek_VF
            // 
            this.cms_PB_Seek_VF.Name = "cms_PB_Seek_VF";
            this.cms_PB_Seek_VF.Size = new System.Drawing.Size(138, 22);
            this.cms_PB_Seek_VF.Text = "Farward";
            this.cms_PB_Seek_VF.Click += new System.EventHandler(this.cms_PB_Seek_VF_Click);
            // 
            // cms_PB_Seek_VB
            // 
            this.cms_PB_Seek_VB.Name = "cms_PB_Seek_VB";
            this.cms_PB_Seek_VB.Size = new System.Drawing.Size(138, 22);
            this.cms_PB_Seek_VB.Text = "Backward";
            this.cms_PB_Seek_VB.Click += new System.EventHandler(this.cms_PB_Seek_VB_Click);
            // 
            // cms_PB_Seek_NextFrame
            // 
            this.cms_PB_Seek_NextFrame.Name = "cms_PB_Seek_NextFrame";
            this.cms_PB_Seek_NextFrame.Size = new System.Drawing.Size(138, 22);
            this.cms_PB_Seek_NextFrame.Text = "NextFrame";
            this.cms_PB_Seek_NextFrame.Click += new System.EventHandler(this.cms_PB_Seek_NextFrame_Click);
            // 
            // cms_PB_Seek_PreFrame
            // 
            this.cms_PB_Seek_PreFrame.Name = "cms_PB_Seek_PreFrame";
            this.cms_PB_Seek_PreFrame.Size = new System.Drawing.Size(138, 22);
            this.cms_PB_Seek_PreFrame.Text = "PreFrame";
            // 
            // cms_PB_Speed
            // 
            this.cms_PB_Speed.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cms_PB_Speed_1,
            this.cms_PB_Speed_2,
            this.cms_PB_Speed_4,
            this.cms_PB_Speed_8});
            this.cms_PB_Speed.Name = "cms_PB_Speed";
            this.cms_PB_Speed.Size = new System.Drawing.Size(160, 22);
            this.cms_PB_Speed.Text = "Speed";
            // 
            // cms_PB_Speed_1
            // 
            this.cms_PB_Speed_1.Checked = true;
            this.cms_PB_Speed_1.CheckState = System.Windows.Forms.CheckState.Checked;
            this.cms_PB_Speed_1.Name = "cms_PB_Speed_1";
            this.cms_PB_Speed_1.Size = new System.Drawing.Size(91, 22);
            this.cms_PB_Speed_1.Tag = "X1";
            this.cms_PB_Speed_1.Text = "1X";
            this.cms_PB_Speed_1.Click += new System.EventHandler(this.cms_PB_Speed_1_Click);
            // 
            // cms_PB_Speed_2
            // 
            this.cms_PB_Speed_2.Name = "cms_PB_Speed_2";
            this.cms_PB_Speed_2.Size = new System.Drawing.Size(91, 22);
            this.cms_PB_Speed_2.Tag = "X2";
            this.cms_PB_Speed_2.Text = "2X";
            this.cms_PB_Speed_2.Click += new System.EventHandler(this.cms_PB_Speed_1_Click);
            // 
            // cms_PB_Speed_4
            // 
            this.cms_PB_Speed_4.Name = "cms_PB_Speed_4";
            this.cms_PB_Speed_4.Size = new System.Drawing.Size(91, 22);
            this.cms_PB_Speed_4.Tag = "X4";
            this.cms_PB_Speed_4.Text = "4X";
            this.cms_PB_Speed_4.Click += new System.EventHandler(this.cms_PB_Speed_1_Click);
            // 
            // cms_PB_Speed_8
            // 
            this.cms_PB_Speed_8.Name = "cms_PB_Speed_8";
            this.cms_PB_Speed_8.Size = new System.Drawing.Size(91, 22);
            this.cms_PB_Speed_8.Tag = "X8";
            this.cms_PB_Speed_8.Text = "8X";
            this.cms_PB_Speed_8.Click += new System.EventHandler(this.cms_PB_Speed_1_Click);
            // 
            // cms_PB_Stream
            // 
            this.cms_PB_Stream.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cms_PB_Stream_Master,
            this.cms_PB_Stream_Slave});
            this.cms_PB_Stream.Name = "cms_PB_Stream";
            this.cms_PB_Stream.Size = new System.Drawing.Size(160, 22);
            this.cms_PB_Stream.Text = "Stream";
            // 
            // cms_PB_Stream_Master
            // 
            this.cms_PB_Stream_Master.Name = "cms_PB_Stream_Master";
            this.cms_PB_Stream_Master.Size = new System.Drawing.Size(115, 22);
            this.cms_PB_Stream_Master.Text = "Master";
            this.cms_PB_Stream_Master.Click += new System.EventHandler(this.cms_PB_Stream_Master_Click);
            // 
            // cms_PB_Stream_Slave
            // 
            this.cms_PB_Stream_Slave.Name = "cms_PB_Stream_Slave";
            this.cms_PB_Stream_Slave.Size = new System.Drawing.Size(115, 22);
            this.cms_PB_Stream_Slave.Text = "Slave";
            this.cms_PB_Stream_Slave.Click += new System.EventHandler(this.cms_PB_Stream_Slave_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(157, 6);
            // 
            // cms_Show
            // 
            this.cms_Show.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.cms_Show_DeviceName,
            this.cms_Show_Stream,
            this.cms_Show_FPS,
            this.cms_Show_RecTime});
            this.cms_Show.Name = "cms_Show";
            this.cms_Show.Size = new System.Drawing.Size(160, 22);
            this.cms_Show.Text = "Show";
            this.cms_Show.Click += new System.EventHandler(this.cms_Show_Click);
            // 
            // cms_Show_DeviceName
            // 
            this.cms_Show_DeviceName.Name = "cms_Show_DeviceName";
            this.cms_Show_DeviceName.Size = new System.Drawing.Size(166, 22);
            this.cms_Show_DeviceName.Text = "Device Name";
            this.cms_Show_DeviceName.Click += new System.EventHandler(this.cms_Show_DeviceName_Click);
            // 
            // cms_Show_Stream
            // 
            this.cms_Show_Stream.Name = "cms_Show_Stream";
            this.cms_Show_Stream.Size = new System.Drawing.Size(166, 22);
            this.cms_Show_Stream.Text = "Stream";
            this.cms_Show_Stream.Click += new System.EventHandler(this.cms_Show_Stream_Click);
            // 
            // cms_Show_FPS
            // 
            this.cms_Show_FPS.Name = "cms_Show_FPS";
            this.cms_Show_FPS.Size = new System.Drawing.Size(166, 22);
            this.cms_Show_FPS.Text = "FPS";
            this.cms_Show_FPS.Click += new System.EventHandler(this.cms_Show_FPS_Click);
            // 
            // cms_Show_RecTime
            // 
            this.cms_Show_RecTime.Name = "cms_Show_RecTime";
            this.cms_Show_RecTime.Size = new System.Drawing.Size(166, 22);
            this.cms_Show_RecTime.Text = "Recording Time";
            this.cms_Show_RecTime.Click += new System.EventHandler(this.cms_Show_RecTime_Click);
            // 
            // cms_PlaybackBar
            // 
            this.cms_PlaybackBar.Checked = true;
            this.cms_PlaybackBar.CheckState = System.Windows.Forms.CheckState.Checked;
            this.cms_PlaybackBar.Name = "cms_PlaybackBar";
            this.cms_PlaybackBar.Size = new System.Drawing.Size(160, 22);
            this.cms_PlaybackBar.Text = "Playback Bar";
            this.cms_PlaybackBar.Click += new System.EventHandler(this.cms_PlaybackBar_Click);
            // 
            // cms_AviExportStart
            // 
            this.cms_AviExportStart.Name = "cms_AviExportStart";
            this.cms_AviExportStart.Size = new System.Drawing.Size(160, 22);
            this.cms_AviExportStart.Text = "AviExport Start";
            this.cms_AviExportStart.Click += new System.EventHandler(this.cms_AviExportStart_Click);
            // 
            // cmsAviExportStartToolStripMenuItem
            // 
            this.cmsAviExportStartToolStripMenuItem.Name = "cmsAviExportStartToolStripMenuItem";
            this.cmsAviExportStartToolStripMenuItem.Size = new System.Drawing.Size(160, 22);
            this.cmsAviExportStartToolStripMenuItem.Text = "AviExport Stop";
            this.cmsAviExportStartToolStripMenuItem.Click += new System.EventHandler(this.cmsAviExportStartToolStripMenuItem_Click);
            // 
            // timerRender
            // 
            this.timerRender.Interval = 1000;
            this.timerRender.Tick += new System.EventHandler(this.timerRender_Tick);
            // 
            // timerDraw
            // 
            this.timerDraw.Interval = 33;
            this.timerDraw.Tick += new System.EventHandler(this.timerDraw_Tick);
            // 
            // TxNVRFile
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.Controls.Add(this.tlpDisplay);
            this.DoubleBuffered = true;
            this.Name = "TxNVRFile";
            this.Size = new System.Drawing.Size(230, 195);
            this.tlpDisplay.ResumeLayout(false);
            this.tplToolBar.ResumeLayout(false);
            this.tplToolBar.PerformLayout();
            this.pnlDisplay.ResumeLayout(false);
            this.pnlDisplay.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmMotion)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picAlarmSensor)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picDisplay)).EndInit();
            this.cmsMain.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tlpDisplay;
        
        private System.Windows.Forms.ContextMenuStrip cmsMain;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Speed;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Speed_1;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Speed_2;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Speed_4;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Speed_8;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Play;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Pause;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Stop;
        private System.Windows.Forms.ToolStripMenuItem cms_Show;
        private System.Windows.Forms.ToolStripMenuItem cms_Show_DeviceName;
        private System.Windows.Forms.ToolStripMenuItem cms_Show_Stream;
        private System.Windows.Forms.ToolStripMenuItem cms_Show_FPS;
        private System.Windows.Forms.ToolStripMenuItem cms_Show_RecTime;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem cms_PlaybackBar;
        private System.Windows.Forms.Panel pnlDisplay;
        private System.Windows.Forms.Label lblSeekTime;
        private TxSliderBar sliderTime;
        private System.Windows.Forms.Button btnForward;
        private System.Windows.Forms.Button btnStop;
        private System.Windows.Forms.Button btnPause;
        private System.Windows.Forms.Button btnPlay;
        private System.Windows.Forms.Button btnBackward;
        private System.Windows.Forms.TableLayoutPanel tplToolBar;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_PlayBackward;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Seek;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Seek_VF;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Seek_VB;
        private System.Windows.Forms.PictureBox picAlarmMotion;
        private System.Windows.Forms.PictureBox picAlarmSensor;
        private System.Windows.Forms.ToolStripMenuItem cms_AviExportStart;
        private System.Windows.Forms.ToolStripMenuItem cmsAviExportStartToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Stream;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Stream_Master;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Stream_Slave;
        public System.Windows.Forms.PictureBox picDisplay;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Seek_NextFrame;
        private System.Windows.Forms.ToolStripMenuItem cms_PB_Seek_PreFrame;
        private System.Windows.Forms.Timer timerRender;
        public System.Windows.Forms.Label lblSelect;
        private System.Windows.Forms.Timer timerDraw;
    }
}
