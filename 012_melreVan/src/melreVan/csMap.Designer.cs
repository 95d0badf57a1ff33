using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace melreVan
{
    public partial class csMap : UserControl
    {
        /// <summary> 
        /// 設計工具所需的變數。
        /// </summary> 
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// 清除任何使用中的資源。
        /// </summary> 
        /// <param name="disposing">如果應該處置受控資源則為 true，否則為 false。</param> 
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 元件設計工具產生的程式碼

        /// <summary> 
        /// 此為設計工具支援所需的方法 - 請勿使用程式碼編輯器修改
        /// 這個方法的內容。
        /// </summary>
        private void InitializeComponent()
        {
            tlpMain = new System.Windows.Forms.TableLayoutPanel();
            lblMapName = new System.Windows.Forms.Label();
            lblMsg3 = new System.Windows.Forms.Label();
            lblMapScale = new System.Windows.Forms.Label();
            vScroll = new System.Windows.Forms.VScrollBar();
            hScroll = new System.Windows.Forms.HScrollBar();
            pnlPapa = new System.Windows.Forms.Panel();
            pnlMap = new System.Windows.Forms.Panel();
            lblSection_1 = new System.Windows.Forms.Label();
            tlpEdit = new System.Windows.Forms.TableLayoutPanel();
            pnlBlockEdit = new System.Windows.Forms.Panel();
            btnClearBlocks = new System.Windows.Forms.Button();
            rdoDelBlocks = new System.Windows.Forms.RadioButton();
            rdoAddBlocks = new System.Windows.Forms.RadioButton();
            rdoBlockMode = new System.Windows.Forms.RadioButton();
            txtIconHeight = new System.Windows.Forms.TextBox();
            rdoIconMode = new System.Windows.Forms.RadioButton();
            nudAngle = new System.Windows.Forms.NumericUpDown();
            lblMsg2 = new System.Windows.Forms.Label();
            txtIconWidth = new System.Windows.Forms.TextBox();
            lblMsg0 = new System.Windows.Forms.Label();
            lblMsg1 = new System.Windows.Forms.Label();
            tlpMain.SuspendLayout();
            pnlPapa.SuspendLayout();
            pnlMap.SuspendLayout();
            tlpEdit.SuspendLayout();
            pnlBlockEdit.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)nudAngle).BeginInit();
            SuspendLayout();
            // 
            // tlpMain
            // 
            tlpMain.BackColor = Color.FromArgb(64, 64, 64);
            tlpMain.ColumnCount = 6;
            tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Percent, 20F));
            tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 80F));
            tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 50F));
            tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Percent, 80F));
            tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 20F));
            tlpMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            tlpMain.Controls.Add(lblMapName, 0, 0);
            tlpMain.Controls.Add(lblMsg3, 1, 0);
            tlpMain.Controls.Add(lblMapScale, 2, 0);
            tlpMain.Controls.Add(vScroll, 4, 1);
            tlpMain.Controls.Add(hScroll, 0, 2);
            tlpMain.Controls.Add(pnlPapa, 0, 1);
            tlpMain.Controls.Add(tlpEdit, 3, 0);
            tlpMain.Dock = DockStyle.Fill;
            tlpMain.Location = new System.Drawing.Point(1, 1);
            tlpMain.Name = "tlpMain";
            tlpMain.RowCount = 3;
            tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 40F));
            tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Percent, 100F));
            tlpMain.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Absolute, 20F));
            tlpMain.Size = new System.Drawing.Size(748, 433);
            tlpMain.TabIndex = 0;
            // 
            // lblMapName
            // 
            lblMapName.AutoSize = true;
            lblMapName.Dock = DockStyle.Fill;
            lblMapName.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            lblMapName.Location = new System.Drawing.Point(3, 0);
            lblMapName.Name = "lblMapName";
            lblMapName.Size = new System.Drawing.Size(113, 40);
            lblMapName.TabIndex = 8;
            lblMapName.Text = "地圖名稱";
            lblMapName.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // lblMsg3
            // 
            lblMsg3.AutoSize = true;
            lblMsg3.Dock = DockStyle.Fill;
            lblMsg3.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            lblMsg3.Location = new System.Drawing.Point(122, 0);
            lblMsg3.Name = "lblMsg3";
            lblMsg3.Size = new System.Drawing.Size(74, 40);
            lblMsg3.TabIndex = 7;
            lblMsg3.Text = "地圖縮放";
            lblMsg3.TextAlign = ContentAlignment.MiddleRight;
            // 
            // lblMapScale
            // 
            lblMapScale.AutoSize = true;
            lblMapScale.Dock = DockStyle.Fill;
            lblMapScale.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            lblMapScale.Location = new System.Drawing.Point(202, 0);
            lblMapScale.Name = "lblMapScale";
            lblMapScale.Size = new System.Drawing.Size(44, 40);
            lblMapScale.TabIndex = 6;
            lblMapScale.Text = "100%";
            lblMapScale.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // vScroll
            // 
            vScroll.Dock = DockStyle.Fill;
            vScroll.Enabled = false;
            vScroll.Location = new System.Drawing.Point(728, 40);
            vScroll.Margin = new System.Windows.Forms.Padding(1, 0, 0, 0);
            vScroll.Name = "vScroll";
            vScroll.Size = new System.Drawing.Size(19, 373);
            vScroll.TabIndex = 1;
            vScroll.ValueChanged += vScroll_ValueChanged;
            // 
            // hScroll
            // 
            tlpMain.SetColumnSpan(hScroll, 4);
            hScroll.Dock = DockStyle.Fill;
            hScroll.Enabled = false;
            hScroll.Location = new System.Drawing.Point(0, 414);
            hScroll.Margin = new System.Windows.Forms.Padding(0, 1, 0, 0);
            hScroll.Name = "hScroll";
            hScroll.Size = new System.Drawing.Size(727, 19);
            hScroll.TabIndex = 0;
            hScroll.ValueChanged += hScroll_ValueChanged;
            // 
            // pnlPapa
            // 
            pnlPapa.BackColor = Color.Gray;
            pnlPapa.BorderStyle = BorderStyle.FixedSingle;
            tlpMain.SetColumnSpan(pnlPapa, 4);
            pnlPapa.Controls.Add(pnlMap);
            pnlPapa.Dock = DockStyle.Fill;
            pnlPapa.Location = new System.Drawing.Point(0, 40);
            pnlPapa.Margin = new System.Windows.Forms.Padding(0);
            pnlPapa.Name = "pnlPapa";
            pnlPapa.Size = new System.Drawing.Size(727, 373);
            pnlPapa.TabIndex = 0;
            // 
            // pnlMap
            // 
            pnlMap.BackColor = Color.White;
            pnlMap.BackgroundImageLayout = ImageLayout.Zoom;
            pnlMap.Controls.Add(lblSection_1);
            pnlMap.ForeColor = Color.Black;
            pnlMap.Location = new System.Drawing.Point(4, 3);
            pnlMap.Name = "pnlMap";
            pnlMap.Size = new System.Drawing.Size(606, 361);
            pnlMap.TabIndex = 0;
            pnlMap.Visible = false;
            pnlMap.DragDrop += pnlMap_DragDrop;
            pnlMap.DragEnter += pnlMap_DragEnter;
            // 
            // lblSection_1
            // 
            lblSection_1.BackColor = Color.FromArgb(255, 192, 192);
            lblSection_1.BorderStyle = BorderStyle.FixedSingle;
            lblSection_1.Cursor = Cursors.Default;
            lblSection_1.Font = new Font("Arial", 9F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            lblSection_1.ForeColor = Color.Yellow;
            lblSection_1.Location = new System.Drawing.Point(290, 167);
            lblSection_1.Margin = new System.Windows.Forms.Padding(0);
            lblSection_1.Name = "lblSection_1";
            lblSection_1.Size = new System.Drawing.Size(26, 25);
            lblSection_1.TabIndex = 79;
            lblSection_1.TextAlign = ContentAlignment.MiddleCenter;
            lblSection_1.Visible = false;
            // 
            // tlpEdit
            // 
            tlpEdit.BackColor = Color.FromArgb(64, 64, 64);
            tlpEdit.ColumnCount = 9;
            tlpMain.SetColumnSpan(tlpEdit, 2);
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 50F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 50F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 80F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 50F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 80F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 50F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 80F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Absolute, 50F));
            tlpEdit.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(SizeType.Percent, 100F));
            tlpEdit.Controls.Add(pnlBlockEdit, 2, 1);
            tlpEdit.Controls.Add(rdoBlockMode, 1, 0);
            tlpEdit.Controls.Add(txtIconHeight, 7, 0);
            tlpEdit.Controls.Add(rdoIconMode, 0, 0);
            tlpEdit.Controls.Add(nudAngle, 3, 0);
            tlpEdit.Controls.Add(lblMsg2, 6, 0);
            tlpEdit.Controls.Add(txtIconWidth, 5, 0);
            tlpEdit.Controls.Add(lblMsg0, 2, 0);
            tlpEdit.Controls.Add(lblMsg1, 4, 0);
            tlpEdit.Dock = DockStyle.Fill;
            tlpEdit.Location = new System.Drawing.Point(250, 1);
            tlpEdit.Margin = new System.Windows.Forms.Padding(1);
            tlpEdit.Name = "tlpEdit";
            tlpEdit.RowCount = 2;
            tlpEdit.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Percent, 50F));
            tlpEdit.RowStyles.Add(new System.Windows.Forms.RowStyle(SizeType.Percent, 50F));
            tlpEdit.Size = new System.Drawing.Size(496, 38);
            tlpEdit.TabIndex = 9;
            // 
            // pnlBlockEdit
            // 
            tlpEdit.SetColumnSpan(pnlBlockEdit, 6);
            pnlBlockEdit.Controls.Add(btnClearBlocks);
            pnlBlockEdit.Controls.Add(rdoDelBlocks);
            pnlBlockEdit.Controls.Add(rdoAddBlocks);
            pnlBlockEdit.Dock = DockStyle.Fill;
            pnlBlockEdit.Location = new System.Drawing.Point(100, 19);
            pnlBlockEdit.Margin = new System.Windows.Forms.Padding(0);
            pnlBlockEdit.Name = "pnlBlockEdit";
            pnlBlockEdit.Size = new System.Drawing.Size(390, 19);
            pnlBlockEdit.TabIndex = 0;
            // 
            // btnClearBlocks
            // 
            btnClearBlocks.BackColor = Color.Silver;
            btnClearBlocks.ForeColor = Color.FromArgb(192, 0, 0);
            btnClearBlocks.Location = new System.Drawing.Point(184, 3);
            btnClearBlocks.Name = "btnClearBlocks";
            btnClearBlocks.Size = new System.Drawing.Size(81, 30);
            btnClearBlocks.TabIndex = 2;
            btnClearBlocks.Text = "全部清除";
            btnClearBlocks.UseVisualStyleBackColor = false;
            btnClearBlocks.Click += btnClearBlocks_Click;
            // 
            // rdoDelBlocks
            // 
            rdoDelBlocks.AutoSize = true;
            rdoDelBlocks.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            rdoDelBlocks.Location = new System.Drawing.Point(92, 7);
            rdoDelBlocks.Name = "rdoDelBlocks";
            rdoDelBlocks.Size = new System.Drawing.Size(57, 19);
            rdoDelBlocks.TabIndex = 1;
            rdoDelBlocks.Text = "減少";
            rdoDelBlocks.UseVisualStyleBackColor = true;
            // 
            // rdoAddBlocks
            // 
            rdoAddBlocks.AutoSize = true;
            rdoAddBlocks.Checked = true;
            rdoAddBlocks.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            rdoAddBlocks.Location = new System.Drawing.Point(14, 7);
            rdoAddBlocks.Name = "rdoAddBlocks";
            rdoAddBlocks.Size = new System.Drawing.Size(57, 19);
            rdoAddBlocks.TabIndex = 0;
            rdoAddBlocks.TabStop = true;
            rdoAddBlocks.Text = "增加";
            rdoAddBlocks.UseVisualStyleBackColor = true;
            // 
            // rdoBlockMode
            // 
            rdoBlockMode.Appearance = Appearance.Button;
            rdoBlockMode.BackColor = Color.FromArgb(64, 64, 64);
            rdoBlockMode.Dock = DockStyle.Fill;
            rdoBlockMode.FlatAppearance.CheckedBackColor = Color.Green;
            rdoBlockMode.FlatStyle = FlatStyle.Flat;
            rdoBlockMode.Location = new System.Drawing.Point(50, 0);
            rdoBlockMode.Margin = new System.Windows.Forms.Padding(0);
            rdoBlockMode.Name = "rdoBlockMode";
            tlpEdit.SetRowSpan(rdoBlockMode, 2);
            rdoBlockMode.Size = new System.Drawing.Size(50, 38);
            rdoBlockMode.TabIndex = 1;
            rdoBlockMode.TabStop = true;
            rdoBlockMode.Text = "路線";
            rdoBlockMode.TextAlign = ContentAlignment.MiddleCenter;
            rdoBlockMode.UseVisualStyleBackColor = false;
            rdoBlockMode.CheckedChanged += rdoIconBlockMode_CheckedChanged;
            // 
            // txtIconHeight
            // 
            txtIconHeight.BackColor = Color.White;
            txtIconHeight.Dock = DockStyle.Fill;
            txtIconHeight.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            txtIconHeight.Location = new System.Drawing.Point(443, 5);
            txtIconHeight.Margin = new System.Windows.Forms.Padding(3, 5, 3, 3);
            txtIconHeight.Name = "txtIconHeight";
            txtIconHeight.Size = new System.Drawing.Size(44, 25);
            txtIconHeight.TabIndex = 10;
            txtIconHeight.Text = "36";
            txtIconHeight.TextAlign = HorizontalAlignment.Center;
            txtIconHeight.TextChanged += txtIconHeight_TextChanged;
            txtIconHeight.KeyPress += txtIconWidth_KeyPress;
            // 
            // rdoIconMode
            // 
            rdoIconMode.Appearance = Appearance.Button;
            rdoIconMode.BackColor = Color.FromArgb(64, 64, 64);
            rdoIconMode.Dock = DockStyle.Fill;
            rdoIconMode.FlatAppearance.CheckedBackColor = Color.Green;
            rdoIconMode.FlatStyle = FlatStyle.Flat;
            rdoIconMode.Location = new System.Drawing.Point(0, 0);
            rdoIconMode.Margin = new System.Windows.Forms.Padding(0);
            rdoIconMode.Name = "rdoIconMode";
            tlpEdit.SetRowSpan(rdoIconMode, 2);
            rdoIconMode.Size = new System.Drawing.Size(50, 38);
            rdoIconMode.TabIndex = 0;
            rdoIconMode.TabStop = true;
            rdoIconMode.Text = "車位";
            rdoIconMode.TextAlign = ContentAlignment.MiddleCenter;
            rdoIconMode.UseVisualStyleBackColor = false;
            rdoIconMode.CheckedChanged += rdoIconBlockMode_CheckedChanged;
            // 
            // nudAngle
            // 
            nudAngle.BackColor = Color.White;
            nudAngle.BorderStyle = BorderStyle.FixedSingle;
            nudAngle.Dock = DockStyle.Fill;
            nudAngle.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            nudAngle.ForeColor = Color.Black;
            nudAngle.Location = new System.Drawing.Point(181, 5);
            nudAngle.Margin = new System.Windows.Forms.Padding(1, 5, 1, 1);
            nudAngle.Maximum = new decimal(new int[] { 360, 0, 0, 0 });
            nudAngle.Name = "nudAngle";
            nudAngle.Size = new System.Drawing.Size(48, 25);
            nudAngle.TabIndex = 9;
            nudAngle.TabStop = false;
            nudAngle.TextAlign = HorizontalAlignment.Center;
            nudAngle.Value = new decimal(new int[] { 360, 0, 0, 0 });
            nudAngle.ValueChanged += nudAngle_ValueChanged;
            // 
            // lblMsg2
            // 
            lblMsg2.AutoSize = true;
            lblMsg2.Dock = DockStyle.Fill;
            lblMsg2.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            lblMsg2.Location = new System.Drawing.Point(363, 0);
            lblMsg2.Name = "lblMsg2";
            lblMsg2.Size = new System.Drawing.Size(74, 19);
            lblMsg2.TabIndex = 4;
            lblMsg2.Text = "圖示高度";
            lblMsg2.TextAlign = ContentAlignment.MiddleRight;
            // 
            // txtIconWidth
            // 
            txtIconWidth.BackColor = Color.White;
            txtIconWidth.Dock = DockStyle.Fill;
            txtIconWidth.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            txtIconWidth.Location = new System.Drawing.Point(313, 5);
            txtIconWidth.Margin = new System.Windows.Forms.Padding(3, 5, 3, 3);
            txtIconWidth.Name = "txtIconWidth";
            txtIconWidth.Size = new System.Drawing.Size(44, 25);
            txtIconWidth.TabIndex = 9;
            txtIconWidth.Text = "36";
            txtIconWidth.TextAlign = HorizontalAlignment.Center;
            txtIconWidth.TextChanged += txtIconWidth_TextChanged;
            txtIconWidth.KeyPress += txtIconWidth_KeyPress;
            // 
            // lblMsg0
            // 
            lblMsg0.AutoSize = true;
            lblMsg0.Dock = DockStyle.Fill;
            lblMsg0.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            lblMsg0.Location = new System.Drawing.Point(103, 0);
            lblMsg0.Name = "lblMsg0";
            lblMsg0.Size = new System.Drawing.Size(74, 19);
            lblMsg0.TabIndex = 5;
            lblMsg0.Text = "旋轉角度";
            lblMsg0.TextAlign = ContentAlignment.MiddleRight;
            // 
            // lblMsg1
            // 
            lblMsg1.AutoSize = true;
            lblMsg1.Dock = DockStyle.Fill;
            lblMsg1.Font = new Font("新細明體", 11.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(136)));
            lblMsg1.Location = new System.Drawing.Point(233, 0);
            lblMsg1.Name = "lblMsg1";
            lblMsg1.Size = new System.Drawing.Size(74, 19);
            lblMsg1.TabIndex = 3;
            lblMsg1.Text = "圖示寬度";
            lblMsg1.TextAlign = ContentAlignment.MiddleRight;
            // 
            // csMap
            // 
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            BackColor = Color.FromArgb(64, 64, 64);
            Controls.Add(tlpMain);
            DoubleBuffered = true;
            ForeColor = Color.White;
            MinimumSize = new System.Drawing.Size(750, 435);
            Name = "csMap";
            Padding = new System.Windows.Forms.Padding(1);
            Size = new System.Drawing.Size(750, 435);
            tlpMain.ResumeLayout(false);
            tlpMain.PerformLayout();
            pnlPapa.ResumeLayout(false);
            pnlMap.ResumeLayout(false);
            tlpEdit.ResumeLayout(false);
            tlpEdit.PerformLayout();
            pnlBlockEdit.ResumeLayout(false);
            pnlBlockEdit.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)nudAngle).EndInit();
            ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tlpMain;
        private System.Windows.Forms.Panel pnlPapa;
        private System.Windows.Forms.HScrollBar hScroll;
        private System.Windows.Forms.VScrollBar vScroll;
        private System.Windows.Forms.Label lblMsg1;
        private System.Windows.Forms.Label lblMsg3;
        private System.Windows.Forms.Label lblMsg0;
        private System.Windows.Forms.Label lblMapScale;
        private System.Windows.Forms.Label lblMsg2;
        private System.Windows.Forms.TextBox txtIconWidth;
        private System.Windows.Forms.TextBox txtIconHeight;
        public System.Windows.Forms.Panel pnlMap;
        private System.Windows.Forms.NumericUpDown nudAngle;
        private System.Windows.Forms.Label lblMapName;
        private System.Windows.Forms.TableLayoutPanel tlpEdit;
        private System.Windows.Forms.RadioButton rdoIconMode;
        private System.Windows.Forms.RadioButton rdoBlockMode;
        private System.Windows.Forms.Panel pnlBlockEdit;
        private System.Windows.Forms.RadioButton rdoDelBlocks;
        private System.Windows.Forms.RadioButton rdoAddBlocks;
        private System.Windows.Forms.Button btnClearBlocks;
        internal System.Windows.Forms.Label lblSection_1;
    }
}
