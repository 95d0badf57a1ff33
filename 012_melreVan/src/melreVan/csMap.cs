/*
 * Shows a map image in a fixed viewport panel with zoom, scrolling and drag-panning, places icon
 * controls on it from dropped tree nodes, and in route mode lets the user select squares of a grid
 * drawn over the image. Setting MapIamge shrinks an oversized image, resets zoom to 100% and
 * resets the scrollbars. MapScaleChange then sizes pnlMap from the viewport and zoom, re-syncs the
 * scrollbars and re-places the icons; wheel, resize, pan and scrollbar events all end in that
 * panel position. Icons live both as pnlMap children and in lstIcons, and the selected one sits in
 * csMapIcon.LastSelectIcon, which the width, height and angle editors read and write. In route
 * mode MapIamgeClone keeps a clean copy of the image, and ShowMapBlocks repaints the grid and the
 * LineBlocks selection onto the shown image from that copy.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace melreVan
{
    public partial class csMap : UserControl
    {
//===========  常數宣告  =====
        public const int MapMaxSize = 4000;
        /// <summary>
        /// Zoom bounds in percent; the MapScale setter ignores any value outside 100 to 500.
        /// </summary>
        private const int _MapScaleMin = 100;
        private const int _MapScaleMax = 500;

//===========  變數宣告  =====
        private float _MapScaleWidth = 1.0f;
        /// <summary>
        /// With _MapScaleWidth above, this is the ratio of the original image size to the stored
        /// size; both stay 1.0 unless CheckMapImageSize shrank the image.
        /// </summary>
        private float _MapScaleHeight = 1.0f;

        /// <summary>
        /// The image shown as pnlMap's background; in route mode ShowMapBlocks paints over it in
        /// place, so it is then not the clean image.
        /// </summary>
        private Image _MapIamge = null;
        /// <summary>
        /// Screen position of the cursor at a left press. With oldhScroll and oldvScroll it is the
        /// reference for drag-panning.
        /// </summary>
        private Point mouseDownPoint = new Point(0, 0);
        private string _mapName = "";
        private int oldhScroll = 0;
        private int oldvScroll = 0;
        /// <summary>
        /// True from a left press on pnlMap until the left button is released; MouseMove acts only
        /// while it is set.
        /// </summary>
        private bool isMove = false;


        private bool _MapIconEdit = false;

        /// <summary>
        /// Percent added or removed per wheel notch; with the 100 to 500 bounds this gives five
        /// zoom levels.
        /// </summary>
        private int _ScaleStep = 100;
        private int _MapScale = 100;
        /// <summary>
        /// Set while MapScaleChange writes the scrollbars itself, so their ValueChanged handlers do
        /// not move pnlMap a second time.
        /// </summary>
        private bool ScrollValueChangedOnly = false;

        /// <summary>
        /// When true, which the IsCtrlDown setter allows only in route mode, a left drag draws a
        /// selection rectangle instead of panning.
        /// </summary>
        private bool _IsCtrlDown = false;
        private List<csMapIcon> lstIcons = new List<csMapIcon>();

//===========  Block相關 變數宣告  =====
        private bool _IsBlockMode = false;
        /// <summary>
        /// Indices of selected grid squares in row-major order (row * BlocksWidthCount + column),
        /// with no duplicates, sorted ascending after each change.
        /// </summary>
        public List<int> LineBlocks = new List<int>();
        /// <summary>
        /// Grid columns, rows and square side in image pixels, all written by ShowMapBlocks.
        /// </summary>
        public int BlocksWidthCount = 0;
        public int BlocksHeightCount = 0;
        public int BlockWidth = 0;
        /// <summary>
        /// Clean copy of the map image used as the base for each route-mode repaint; set to null on
        /// leaving route mode.
        /// </summary>
        private Image MapIamgeClone = null;


        private bool _TEST_ICOM_ALARM = false;


//===========  控制項開始從這裡  =====
        public csMap()
        {
            // Controls must exist before the mouse handlers below are attached to pnlMap.
            InitializeComponent();

            pnlMap.Visible = false;
            pnlMap.BackgroundImageLayout = ImageLayout.Zoom;
            pnlMap.MouseDown += pnlMap_MouseDown;
            pnlMap.MouseMove += pnlMap_MouseMove;
            pnlMap.MouseUp += pnlMap_MouseUp;
            pnlMap.MouseEnter += pnlMap_MouseEnter;
            pnlMap.MouseWheel += pnlMap_MouseWheel;

            // Checking this raises rdoIconBlockMode_CheckedChanged, which shows the icon-editor
            // row and sets IsBlockMode to false.
            rdoIconMode.Checked = true;
        }


//===========  副程式:副程式:副程式  =====
        private void objVisible(bool IsVisible)
        {
            // Calls come in pairs: false before bulk changes hides the map and suspends layout,
            // and true shows it and resumes the layout that the false branch suspended.
            if (!IsVisible)
            {
                this.SuspendLayout();
                pnlMap.SuspendLayout();
                pnlMap.Visible = false;
            }
            else
            {
                pnlMap.Visible = true;

                pnlMap.ResumeLayout(false);
                pnlMap.PerformLayout();
                this.ResumeLayout(false);
                this.PerformLayout();
            }
        }

        /// <summary>
        /// Shrinks an image whose width or height exceeds MapMaxSize so that its longer side
        /// becomes MapMaxSize, keeping the aspect ratio with integer division. For example,
        /// 8000x2000 becomes 4000x1000, and both ratios become 2.0. Images within the limit, and
        /// null, are left as they are with ratios 1.0.
        /// </summary>
        private void CheckMapImageSize(ref System.Drawing.Image srcImg)
        {
            _MapScaleWidth = 1.0f;
            _MapScaleHeight = 1.0f;
            if (srcImg == null) return;

            if (srcImg.Width > MapMaxSize || srcImg.Height > MapMaxSize)
            {
                int iw = 0, ih = 0;
                // A square image takes the else branch, which gives the same result.
                if (srcImg.Width > srcImg.Height)
                {
                    iw = MapMaxSize;
                    ih = srcImg.Height * iw / srcImg.Width;
                }
                else
                {
                    ih = MapMaxSize;
                    iw = srcImg.Width * ih / srcImg.Height;
                }

                Image img2 = new Bitmap(iw, ih);
                Graphics graph = Graphics.FromImage(img2);

                Rectangle Destrect = new Rectangle(0, 0, iw, ih);
                Rectangle Orirect = new Rectangle(0, 0, srcImg.Width, srcImg.Height);
                graph.DrawImage(srcImg, Destrect, Orirect, GraphicsUnit.Pixel);

                // Original-to-stored ratios, exposed through MapScaleWidth and MapScaleHeight.
                _MapScaleWidth = (float)srcImg.Width / iw;
                _MapScaleHeight = (float)srcImg.Height / ih;

                srcImg = img2;
            }
        }

        // 地圖寬度放大倍率
        public float MapScaleWidth{ get { return _MapScaleWidth; } }

        // 地圖高度放大倍率
        public float MapScaleHeight { get { return _MapScaleHeight; } }

        // 指定地圖Iamge
        public Image MapIamge
        {
            get { return _MapIamge; }
            set 
            { 
                // The field is passed by ref below, so _MapIamge may be replaced by the shrunk
                // copy.
                _MapIamge = value;
                if (_MapIamge != null)
                {
                    CheckMapImageSize(ref _MapIamge);
                    // In route mode a fresh clean copy is taken from the possibly shrunk image.
                    // Otherwise no copy is kept.
                    MapIamgeClone = IsBlockMode ? (Image)_MapIamge.Clone() : null;

                    pnlMap.BackgroundImage = MapIamge;
                    // Each new image starts at 100%, and MapScaleChange then sizes the panel to
                    // fit.
                    MapScale = _MapScaleMin;
                    MapScaleChange();
                    // Scroll range 0..1 with value 0 makes the proportional carry-over in
                    // MapScaleChange start at zero without dividing by a zero maximum.
                    hScroll.Minimum = 0; hScroll.Maximum = 1; hScroll.Value = 0;
                    vScroll.Minimum = 0; vScroll.Maximum = 1; vScroll.Value = 0;
                    pnlMap.Visible = true;
                }
                else
                {
                    // A null image hides the map and clears the name label through MapName.
                    pnlMap.Visible = false;
                    MapName = "";
                }
            }
        }

        // 指定地圖名稱
        public string MapName
        {
            get { return _mapName; }
            set
            {
                _mapName = value;
                lblMapName.Text = _mapName;
            }
        }

        // 指定目前使用的MapIcon
        public csMapIcon CurMapIcon
        {
            get { return csMapIcon.LastSelectIcon; }
            set
            {
                // The selection is read and written through the type name, so every csMap shares
                // it.
                csMapIcon.LastSelectIcon = value;
                if (csMapIcon.LastSelectIcon == null)
                {
                    // Setting these raises the TextChanged and ValueChanged handlers. With a null
                    // icon they return at once. Otherwise the values come from the icon itself, so
                    // the handlers find nothing changed and raise no events.
                    txtIconWidth.Text = "";
                    txtIconHeight.Text = "";
                    nudAngle.Value = 0;
                }
                else
                {
                    txtIconWidth.Text = csMapIcon.LastSelectIcon.IconSize.Width.ToString();
                    txtIconHeight.Text = csMapIcon.LastSelectIcon.IconSize.Height.ToString();
                    nudAngle.Value = csMapIcon.LastSelectIcon.Angle;
                }
            }
        }

        // 指定時是否開啟MapIcon的編輯功能
        public bool MapIconEdit
        {
            get { return _MapIconEdit; }
            set
            {
                _MapIconEdit = value;
                tlpEdit.Visible = _MapIconEdit;
            }
        }

        // 指定 MapIcon 移動至附近數據
        public void MoveToNearbyIcon(csMapIcon srcIcon, csMapIcon destIcon)
        {
            // Puts destIcon a quarter of srcIcon's scaled size right of and below srcIcon's scaled
            // location. For example, location (0.5, 0.5) and scaled size (0.04, 0.02) give (0.51,
            // 0.505). The placement is then applied through UpdateLocation.
            if (srcIcon == null || destIcon == null) return;
            PointF gPoint = new PointF(srcIcon.IconScaleLocation.X + (srcIcon.IconScaleSize.Width / 4f), srcIcon.IconScaleLocation.Y + (srcIcon.IconScaleSize.Height / 4f));
            destIcon.IconScaleLocation = gPoint;
            destIcon.UpdateLocation();
        }


//===========  副程式:地圖縮放功能  =====
        private int MapScale
        {
            get { return _MapScale; }
            set
            {
                // Out-of-range values are dropped silently. At 500%, MapScale += step leaves 500,
                // and the wheel handler then sees no change.
                if (value > _MapScaleMax) return;
                if (value < _MapScaleMin) return;
                _MapScale = value;
                lblMapScale.Text = string.Format("{0}%", _MapScale);
            }
        }

        // 依比率調整地圖縮。限制在(100% ~ 500%)
        // 調整的過程中會先將畫面隱藏起來，避免畫面出現上下晃動的現象
        private void MapScaleChange()
        {
            // Fits pnlMap to the pnlPapa viewport at the current zoom. If the image aspect is at
            // least the viewport's, the width is tied to the viewport width; otherwise the height
            // is tied to the viewport height. For example, a 727x373 viewport with a 2000x1000
            // image is width-bound: 100% gives 727x363, and 200% gives 1454x727.
            if (MapIamge == null) return;

            objVisible(false);

            //判斷長寬比例
            bool islenWidth = (float)MapIamge.Size.Width / MapIamge.Size.Height >= (float)pnlPapa.Width / pnlPapa.Height;
            if (islenWidth)
            {
                float gw = (float)pnlPapa.Width * MapScale / 100;
                float gh = (float)MapIamge.Size.Height * gw / MapIamge.Size.Width;
                pnlMap.Size = new Size((int)gw, (int)gh);
            }
            else
            {
                float gh = (float)pnlPapa.Height * MapScale / 100;
                float gw = (float)MapIamge.Size.Width * gh / MapIamge.Size.Height;
                pnlMap.Size = new Size((int)gw, (int)gh);
            }


            // From here the handlers ignore scrollbar writes, and pnlMap.Left and Top are set
            // directly.
            ScrollValueChangedOnly = true;
            // Overflow beyond the viewport becomes the scroll maximum, and the old position is
            // scaled to the new range. For example, value 100 of max 400 becomes 200 of max 800.
            // With no overflow, the map is centred and scrolling is turned off.
            int gspace = pnlMap.Size.Width - pnlPapa.Width;
            if (gspace > 0)
            {
                float oldValue = hScroll.Value;
                float oldMax = hScroll.Maximum;
                hScroll.Minimum = 0;
                hScroll.Maximum = gspace;
                hScroll.Value = (int)(oldValue * (hScroll.Maximum / oldMax));
                pnlMap.Left = -hScroll.Value;
                hScroll.Enabled = true;
            }
            else
            {
                hScroll.Enabled = false;
                hScroll.Value = 0;
                pnlMap.Left = (pnlPapa.Width / 2) - (pnlMap.Size.Width / 2);
            }

            gspace = pnlMap.Size.Height - pnlPapa.Height;
            if (gspace > 0)
            {
                float oldValue = vScroll.Value;
                float oldMax = vScroll.Maximum;
                vScroll.Minimum = 0;
                vScroll.Maximum = gspace;
                vScroll.Value = (int)(oldValue * (vScroll.Maximum / oldMax));
                pnlMap.Top = -vScroll.Value;
                vScroll.Enabled = true;
            }
            else
            {
                vScroll.Enabled = false;
                vScroll.Value = 0;
                pnlMap.Top = (pnlPapa.Height / 2) - (pnlMap.Size.Height / 2);
            }
            ScrollValueChangedOnly = false;
                                    
            // Icons are re-placed after the panel resize so they follow the new panel size.
            if (lstIcons != null && lstIcons.Count > 0)
            {
                foreach (csMapIcon item in lstIcons)
                {
                    ModifyIconScaleSize(item);
                }
            }

            objVisible(true);
        }

        private void pnlMap_MouseEnter(object sender, EventArgs e)
        {
            // The panel takes focus on hover so that MouseWheel events reach it.
            pnlMap.Focus();
        }

        /// <summary>
        /// Changes the zoom by one step per wheel event, whatever the size of Delta. The view is
        /// then scrolled so its offset is the same fraction of the scroll range as the cursor's
        /// position across the panel before the resize. For example, x=300 on a 727-wide panel
        /// gives about 0.41; at 200% the range is 727, so the value becomes about 300.
        /// </summary>
        private void pnlMap_MouseWheel(object sender, MouseEventArgs e)
        {
            if (MapIamge == null) return;

            int oldscale = MapScale;
            int ss = e.Delta;
            if (ss > 0)                 //放大
            {
                MapScale += _ScaleStep;
            }
            else if (ss < 0)            //縮小
            {
                MapScale -= _ScaleStep;
            }




            float gx = (float)e.X / (float)pnlMap.Width;
            float gy = (float)e.Y / (float)pnlMap.Height;

            Console.WriteLine("---->> MapScale={0}", MapScale);
            Console.WriteLine("gx({0}) = e.x({1}) / pnlMap.Width({2})", gx, e.X, pnlMap.Width);
            Console.WriteLine("gy({0}) = e.y({1}) / pnlMap.Height({2})", gy, e.Y, pnlMap.Height);

            if (oldscale != MapScale)
            {
                MapScaleChange();
            }

            if (hScroll.Enabled)
            {
                float xxValue = hScroll.Maximum * gx;
                if (hScroll.Value != xxValue)
                {
                    int gValue = (int)xxValue;
                    // ScrollBar.Value throws outside Minimum..Maximum, so the value is checked
                    // first. This write does move the panel, because ScrollValueChangedOnly is
                    // false again.
                    if (gValue >= hScroll.Minimum && gValue <= hScroll.Maximum)
                    {
                        hScroll.Value = gValue;
                    }
                }
            }

            if (vScroll.Enabled)
            {
                float yyValue = vScroll.Maximum * gy;
                if (vScroll.Value != yyValue)
                {
                    int gValue = (int)yyValue;
                    if (gValue >= vScroll.Minimum && gValue <= vScroll.Maximum)
                    {
                        vScroll.Value = gValue;
                    }
                }
            }
        }

        //  MAP 要跟著視窗改變大小
        protected override void OnResize(EventArgs e)
        {
            // The map is re-fitted whenever the control's size changes.
            base.OnResize(e);
            MapScaleChange();
        }

//===========  副程式:地圖移動功能  =====
        public bool IsCtrlDown
        {
            //方塊模式，IsCtrlDown 依設定值
            //正常模式，IsCtrlDown 強制為 False
            get { return _IsCtrlDown; }
            // Outside route mode the flag is forced to false with the default cursor. In route
            // mode the cross cursor shows that dragging will select.
            set
            {
                if (IsBlockMode)
                {
                    _IsCtrlDown = value;
                    this.Cursor = _IsCtrlDown ? Cursors.Cross : Cursors.Default;
                }
                else
                {
                    _IsCtrlDown = false;
                    this.Cursor = Cursors.Default;
                }
            }
        }

        /// <summary>
        /// A left press either starts a selection, with lblSection_1 as a 1x1 rubber band at the
        /// press point, or records the start of a pan. The pan uses screen coordinates because
        /// pnlMap itself moves under the cursor while panning, which would shift client
        /// coordinates.
        /// </summary>
        private void pnlMap_MouseDown(object sender, MouseEventArgs e)
        {
            if (MapIamge == null) return;

            if (e.Button == MouseButtons.Left)
            {
                if (IsCtrlDown)
                {
                    // Red with alpha 50.
                    lblSection_1.BackColor = Color.FromArgb(50, 255, 0, 0);
                    lblSection_1.Visible = true;
                    lblSection_1.Location = e.Location;
                    lblSection_1.Size = new Size(1, 1);
                }
                else
                {
                    mouseDownPoint.X = System.Windows.Forms.Cursor.Position.X;
                    mouseDownPoint.Y = System.Windows.Forms.Cursor.Position.Y;
                    oldhScroll = hScroll.Value;
                    oldvScroll = vScroll.Value;
                }
                isMove = true;
            }
        }

        private void pnlMap_MouseMove(object sender, MouseEventArgs e)
        {
            if (MapIamge == null) return;

            if (isMove)
            {
                if (IsCtrlDown)
                {
                    // The rubber band keeps its top-left corner at the press point and stretches
                    // to the cursor.
                    lblSection_1.Size = new Size(e.X - lblSection_1.Left, e.Y - lblSection_1.Top);
                }
                else
                {
                    // The screen-cursor offset since the press is subtracted from the starting
                    // scroll values and clamped to range, and ValueChanged then moves the panel.
                    // For example, start 200 and drag right by 50 give 150, so pnlMap.Left becomes
                    // -150.
                    int xmove = System.Windows.Forms.Cursor.Position.X - mouseDownPoint.X;
                    int ymove = System.Windows.Forms.Cursor.Position.Y - mouseDownPoint.Y;

                    if (hScroll.Enabled)
                    {
                        int goTo = oldhScroll - xmove;
                        if (goTo < hScroll.Minimum) goTo = hScroll.Minimum;
                        if (goTo > hScroll.Maximum) goTo = hScroll.Maximum;
                        hScroll.Value = goTo;
                    }

                    if (vScroll.Enabled)
                    {
                        int goTo = oldvScroll - ymove;
                        if (goTo < vScroll.Minimum) goTo = vScroll.Minimum;
                        if (goTo > vScroll.Maximum) goTo = vScroll.Maximum;
                        vScroll.Value = goTo;
                    }
                }
            }
        }

        /// <summary>
        /// On release after a selection, the rubber band is converted from panel pixels to image
        /// pixels by dividing by the panel-to-image ratio. For example, a 1454-wide panel over a
        /// 2000-wide image gives 0.727, so Left 727 maps to X 1000. If any square changed, the
        /// route is redrawn and EvnMAP_BlocksChange is raised with null args.
        /// </summary>
        private void pnlMap_MouseUp(object sender, MouseEventArgs e)
        {
            if (MapIamge == null) return;

            if (e.Button == MouseButtons.Left)
            {
                isMove = false;
                if (IsCtrlDown && lblSection_1.Visible)
                {
                    lblSection_1.Visible = false;

                    float gWidth = (float)pnlMap.Width / (float)MapIamge.Width;
                    float gHeight = (float)pnlMap.Height / (float)MapIamge.Height;

                    RectangleF selRect;
                    selRect = new RectangleF();
                    selRect.X = (float)lblSection_1.Left / gWidth;
                    selRect.Y = (float)lblSection_1.Top / gWidth;
                    selRect.Width = (float)lblSection_1.Width / gWidth;
                    selRect.Height = (float)lblSection_1.Height / gHeight;

                    if (IsGetMapBlocks(selRect))
                    {
                        ShowMapBlocks();
                        if (EvnMAP_BlocksChange != null) EvnMAP_BlocksChange(this, null);
                    }
                }
            }
        }



//===========  副程式:MAP滾輪功能  =====
        private void hScroll_ValueChanged(object sender, EventArgs e)
        {
            // The map follows the scrollbar only for user or programmatic scrolling, not during
            // MapScaleChange.
            if (MapIamge == null) return;
            if (ScrollValueChangedOnly) return;
            pnlMap.Left = -hScroll.Value;
        }

        private void vScroll_ValueChanged(object sender, EventArgs e)
        {
            if (MapIamge == null) return;
            if (ScrollValueChangedOnly) return;
            pnlMap.Top = -vScroll.Value;
        }

//===========  副程式:MAP拖放功能  =====
        public event EventHandler EvnMAP_DragDrop;

        public bool AllowDropMap
        {
            get { return pnlMap.AllowDrop; }
            set { pnlMap.AllowDrop = value; }
        }

        /// <summary>
        /// Accepts a copy whenever the first offered format yields any non-null object; the type is
        /// checked only on drop.
        /// </summary>
        private void pnlMap_DragEnter(object sender, DragEventArgs e)
        {
            object obj1 = e.Data.GetData(e.Data.GetFormats()[0]);
            if (obj1 != null)
                e.Effect = DragDropEffects.Copy;
            else
                e.Effect = DragDropEffects.None;
        }

        /// <summary>
        /// Expects a List&lt;TreeNode&gt; in the first data format. Only level-1 nodes whose Name
        /// is not already an icon on the map become new CAR icons. The drop point, given in screen
        /// coordinates, is stored as a fraction of the panel size.
        /// </summary>
        private void pnlMap_DragDrop(object sender, DragEventArgs e)
        {
            try
            {
                List<TreeNode> nodeList = (List<TreeNode>)e.Data.GetData(e.Data.GetFormats()[0]);
                if (nodeList != null && nodeList.Count > 0)
                {
                    // 先將屏幕坐標轉為客戶區坐標 
                    PointF gPoint = (PointF)pnlMap.PointToClient(new Point(e.X, e.Y));

                    List<csMapIcon> newDataList = new List<csMapIcon>();
                    for (int i = 0; i < nodeList.Count; i++)
                    {
                        TreeNode item = nodeList[i];
                        if (item != null && item.Level == 1)
                        {
                            if (!ContainsMapIcon(item.Name))
                            {
                                PointF gLocation = new PointF(gPoint.X / pnlMap.Width, gPoint.Y / pnlMap.Height);
                                // Empty size lets CreateMapIcon take the current icon's scaled
                                // size, and the angle comes from the angle editor.
                                csMapIcon dItem = CreateMapIcon(item.Name, item.Text, gLocation, SizeF.Empty, (int)nudAngle.Value, csMapIcon.enumMapIconType.CAR);
                                dItem.CanMove = true;
                                newDataList.Add(dItem);
                                AddMapIconToMap(dItem);

                                // Each new icon becomes current, so the next node in the same drop
                                // gets this icon's size. The node's Tag keeps the icon, and its
                                // images switch to "CarAdd".
                                CurMapIcon = dItem;
                                item.Tag = dItem;
                                item.ImageKey = "CarAdd";
                                item.SelectedImageKey = "CarAdd";
                            }
                        }
                    }

                    // Subscribers get only the icons created by this drop, inside a lstEventArgs;
                    // no event is raised when none were created.
                    if (EvnMAP_DragDrop != null && newDataList.Count > 0)
                    {
                        lstEventArgs eventArgs = new lstEventArgs();
                        eventArgs.ListData = newDataList;
                        EvnMAP_DragDrop(sender, eventArgs);
                    }
                } 
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

//===========  副程式:Map Icon功能  =====
        public csMapIcon CreateMapIcon(string IconName, string IconText, PointF IconScalseLocation, SizeF IconScaleSize, int IconAngle, csMapIcon.enumMapIconType mapIconType)
        {
            // An empty size or location falls back to the current icon's values, and the location
            // defaults to the centre (0.5, 0.5) when no icon is current. A location of exactly (0,
            // 0) counts as unset.
            if (IconScaleSize == SizeF.Empty && CurMapIcon != null)
            {
                //依據上個圖示大小設定
                IconScaleSize = CurMapIcon.IconScaleSize;
            }

            if (IconScalseLocation == PointF.Empty)
            {
                if (CurMapIcon == null)
                    IconScalseLocation = new PointF(0.5f, 0.5f);
                else
                {
                    IconScalseLocation = CurMapIcon.IconScaleLocation;
                }
            }

            csMapIcon res = new csMapIcon(mapIconType);
            res.ALARM_Image = new Bitmap(melreVan.Properties.Resources.question24);
            // GATE and COUNTER use the car image as well.
            switch (mapIconType)
            {
                case csMapIcon.enumMapIconType.CAR:
                    res.IconImage = new Bitmap(melreVan.Properties.Resources.car_Icon);
                    break;
                case csMapIcon.enumMapIconType.LED_PANEL:
                    res.IconImage = new Bitmap(melreVan.Properties.Resources.panel_Icon);
                    break;
                case csMapIcon.enumMapIconType.GATE:               //未定義
                    res.IconImage = new Bitmap(melreVan.Properties.Resources.car_Icon);
                    break;
                case csMapIcon.enumMapIconType.COUNTER:            //未定義
                    res.IconImage = new Bitmap(melreVan.Properties.Resources.car_Icon);
                    break;
            }

            // Empty size means the image's pixel size, and IconScaleSize is left unset. Otherwise
            // the scaled size is a fraction of the stored map image. For example, 0.02x0.03 on a
            // 4000x2000 image gives 80x60.
            if (IconScaleSize == SizeF.Empty)
            {
                res.IconSize = res.IconImage.Size;
            }
            else
            {
                if (MapIamge != null)
                {
                    res.IconSize = new Size((int)(IconScaleSize.Width * MapIamge.Width), (int)(IconScaleSize.Height * MapIamge.Height)); ;
                }
                res.IconScaleSize = IconScaleSize;
            }
            res.IconScaleLocation = IconScalseLocation;
            res.Name = IconName;
            res.Text = IconText;
            res.Angle = IconAngle;
            return res;
        }

        // 批次增加 Map Icon
        public void AddMapIcons(List<csMapIcon> lstIcons)
        {
            // The parameter shadows the lstIcons field; AddMapIconToMap adds each item to the
            // field. CheckBlockMode runs afterwards because the grid square size is derived from
            // the icon sizes.
            objVisible(false);

            foreach (csMapIcon item in lstIcons)
            {
                AddMapIconToMap(item);
            }
            
            CheckBlockMode();
            objVisible(true);
        }

        // 增加 Map Icon
        public void AddMapIconToMap(csMapIcon item)
        {
            // Adding the same instance twice does nothing; duplicates by name are checked
            // separately through ContainsMapIcon.
            if (!pnlMap.Contains(item))
            {
                pnlMap.Controls.Add(item);
                lstIcons.Add(item);
                AddMapIconEvents(item);

                // Same sizing rule as CreateMapIcon: empty scaled size means image pixels, and
                // otherwise a fraction of the map image.
                if (item.IconScaleSize == SizeF.Empty)
                    item.IconSize = item.IconImage.Size;
                else
                {
                    if (MapIamge != null)
                        item.IconSize = new Size((int)(item.IconScaleSize.Width * MapIamge.Width), (int)(item.IconScaleSize.Height * MapIamge.Height));
                }
                ModifyIconScaleSize(item);

                // Newer icons are drawn above earlier ones and above lblSection_1.
                item.BringToFront();
            }
        }

        // 清除所有 MapIcon
        public void ClearMapControlsEvent()
        {
            // Icons are collected first and removed afterwards, because removing controls while
            // enumerating pnlMap.Controls would change the collection being walked. lstIcons is
            // cleared only when at least one icon was found.
            if (pnlMap.Controls.Count > 0)
            {
                objVisible(false);
                List<csMapIcon> delList = new List<csMapIcon>();
                foreach (Control item in pnlMap.Controls)
                {
                    if (item.GetType().Name == "csMapIcon")
                    {
                        csMapIcon gItem = (csMapIcon)item;
                        delList.Add(gItem);
                    }
                }
                if (delList.Count > 0)
                {
                    foreach (csMapIcon item in delList)
                    {
                        pnlMap.Controls.Remove(item);
                        DelMapIconEvents(item);
                    }
                    lstIcons.Clear();
                }
                objVisible(true);
            }
        }

        // 判斷是否存在相同Name的MapIcon
        public bool ContainsMapIcon(string IconName)
        {
            // Matches on the child control's Name, which CreateMapIcon sets from the icon name.
            // Null or empty names give false.
            if (string.IsNullOrEmpty(IconName)) return false;

            if (pnlMap.Controls.ContainsKey(IconName))
                return true;
            else
                return false;
        }

        // 移除指定Name的MapIcon
        public void RemoveMapIcon(string IconName)
        {
            if (string.IsNullOrEmpty(IconName)) return;

            if (pnlMap.Controls.ContainsKey(IconName))
            {
                // The named child is cast to csMapIcon, so icon names are expected not to clash
                // with other child controls.
                csMapIcon item = (csMapIcon)pnlMap.Controls[IconName];
                DelMapIconEvents(item);
                pnlMap.Controls.Remove(item);
                lstIcons.Remove(item);
            }
        }

//===========  副程式:Map Icon 事件  =====
        public event EventHandler EvnMapIcon_Click;                 // MapIcon 按下事件
        public event EventHandler EvnMapIcon_SizeChange;
        public event EventHandler EvnMapIcon_AngleChange;
        public event MouseEventHandler EvnMapIcon_MouseDown;
        public event MouseEventHandler EvnMapIcon_MouseMove;

        /// <summary>
        /// Handlers are attached on add and detached on remove, so removed icons no longer raise
        /// the map's events.
        /// </summary>
        private void AddMapIconEvents(csMapIcon item)
        {
            item.Click += MapIcon_Click;
            item.MouseDown += MapIcon_MouseDown;
            item.MouseMove += MapIcon_MouseMove;
        }

        private void DelMapIconEvents(csMapIcon item)
        {
            item.Click -= MapIcon_Click;
            item.MouseDown -= MapIcon_MouseDown;
            item.MouseMove -= MapIcon_MouseMove;
        }

        /// <summary>
        /// Clicking or pressing an icon raises it, makes it current (refreshing the editors), then
        /// forwards the event with the icon as sender.
        /// </summary>
        private void MapIcon_Click(object sender, EventArgs e)
        {
            csMapIcon item = (csMapIcon)sender;
            item.BringToFront();
            CurMapIcon = item;
            if (EvnMapIcon_Click != null) EvnMapIcon_Click(sender, e);
        }

        private void MapIcon_MouseDown(object sender, MouseEventArgs e)
        {
            csMapIcon item = (csMapIcon)sender;
            item.BringToFront();
            CurMapIcon = item;
            if (EvnMapIcon_MouseDown != null) EvnMapIcon_MouseDown(sender, e);
        }

        private void MapIcon_MouseMove(object sender, MouseEventArgs e)
        {
            if (EvnMapIcon_MouseMove != null) EvnMapIcon_MouseMove(sender, e);
        }

        private void nudAngle_ValueChanged(object sender, EventArgs e)
        {
            // Applies the editor's angle only to the current icon, and only when it differs;
            // CreateIconRegion is then called and the icon is passed as sender.
            if (CurMapIcon != null)
            {
                int gValue = (int)nudAngle.Value;
                if (CurMapIcon.Angle != gValue)
                {
                    CurMapIcon.Angle = gValue;
                    CurMapIcon.CreateIconRegion();

                    if (EvnMapIcon_AngleChange != null) EvnMapIcon_AngleChange(CurMapIcon, e);
                }
            }
        }

        /// <summary>
        /// CreateIconRegion runs before UpdateLocation for each re-placed icon.
        /// </summary>
        private void ModifyIconScaleSize(csMapIcon item)
        {
            if (item == null) return;
            item.CreateIconRegion();
            item.UpdateLocation();
        }

        // 調整Icon Item 寬度
        private void txtIconWidth_TextChanged(object sender, EventArgs e)
        {
            // Empty or non-numeric text is ignored. The height is kept, and the event fires only
            // when the size really changes.
            if (CurMapIcon == null) return;
            int gValue = 0;
            if (int.TryParse(txtIconWidth.Text, out gValue))
            {
                Size gSize = new Size(gValue, CurMapIcon.IconSize.Height);
                if (CurMapIcon.IconSize != gSize)
                {
                    CurMapIcon.IconSize = gSize;
                    CurMapIcon.CreateIconRegion();
                    if (EvnMapIcon_SizeChange != null) EvnMapIcon_SizeChange(CurMapIcon, e);
                }
            }
        }

        // 調整Icon Item 高度
        private void txtIconHeight_TextChanged(object sender, EventArgs e)
        {
            if (CurMapIcon == null) return;
            int gValue = 0;
            if (int.TryParse(txtIconHeight.Text, out gValue))
            {
                Size gSize = new Size(CurMapIcon.IconSize.Width, gValue);
                if (CurMapIcon.IconSize != gSize)
                {
                    CurMapIcon.IconSize = gSize;
                    CurMapIcon.CreateIconRegion();
                    if (EvnMapIcon_SizeChange != null) EvnMapIcon_SizeChange(CurMapIcon, e);
                }
            }
        }

        /// <summary>
        /// Shared by both size boxes; only the keys '0' to '9' and backspace get through.
        /// </summary>
        private void txtIconWidth_KeyPress(object sender, KeyPressEventArgs e)
        {
            if ((e.KeyChar != '\b') && (e.KeyChar < '0' || e.KeyChar > '9'))
                e.Handled = true;
        }

//===========  副程式:MAP 方塊功能  =====
        public event EventHandler EvnMAP_BlocksChange;

        // 清除所有路線的連線
        private void btnClearBlocks_Click(object sender, EventArgs e)
        {
            // Empties the selection and repaints the grid with no filled squares.
            LineBlocks.Clear();
            ShowMapBlocks();
        }

        /// <summary>
        /// Both mode buttons share this handler, and the one being unchecked returns at once. Icon
        /// mode shows row 0 (angle and size editors), and route mode shows row 1 (add, remove,
        /// clear). The mode buttons span both rows, so they stay visible.
        /// </summary>
        private void rdoIconBlockMode_CheckedChanged(object sender, EventArgs e)
        {
            RadioButton item = (RadioButton)sender;
            if (!item.Checked) return;

            if (item.Equals(rdoIconMode))
            {
                //車位模式
                tlpEdit.RowStyles[0] = new RowStyle(SizeType.Percent, 100);
                tlpEdit.RowStyles[1] = new RowStyle(SizeType.Percent, 0);
                IsBlockMode = false;
            }
            else
            {
                //路線模式
                tlpEdit.RowStyles[0] = new RowStyle(SizeType.Percent, 0);
                tlpEdit.RowStyles[1] = new RowStyle(SizeType.Percent, 100);
                IsBlockMode = true;
            }
        }

        /// <summary>
        /// Entering route mode keeps a clean copy, unless one exists, and paints the grid. Leaving
        /// it restores the image from that copy and drops the copy. Because painting works in
        /// place, the copy is the only clean image while in route mode.
        /// </summary>
        private void CheckBlockMode()
        {
            if (IsBlockMode)
            {
                if (MapIamge == null) return;
                if (MapIamgeClone == null) MapIamgeClone = (Image)MapIamge.Clone();
                ShowMapBlocks();
            }
            else
            {
                if (MapIamgeClone == null) return;
                _MapIamge = (Image)MapIamgeClone.Clone();
                pnlMap.BackgroundImage = _MapIamge;
                MapIamgeClone = null;
            }
        }


        private bool IsBlockMode
        {
            // The setter runs CheckBlockMode even when the value is unchanged.
            get { return _IsBlockMode; }
            set
            {
                _IsBlockMode = value;
                CheckBlockMode();
            }
        }

        /// <summary>
        /// The square side is the average icon width or the average icon height, whichever total is
        /// smaller. For example, icons 36x36 and 40x20 give w=76 and h=56, so the squares are
        /// 28x28. With no icons it is 15x15, and with no image either it is Empty.
        /// </summary>
        private Size GetBlockSize()
        {
            Size gSize = Size.Empty;
            if (lstIcons.Count > 0)
            {
                float w = 0;
                float h = 0;
                foreach (csMapIcon item in lstIcons)
                {
                    w += item.IconSize.Width;
                    h += item.IconSize.Height;
                }

                if (w < h)
                    gSize = new Size((int)(w / lstIcons.Count), (int)(w / lstIcons.Count));
                else
                    gSize = new Size((int)(h / lstIcons.Count), (int)(h / lstIcons.Count));

            }
            else
            {
                if (MapIamge != null)
                {
                    gSize = new Size(15, 15);
                }

            }
            return gSize;
        }

        // 取得地圖中出現的 Block,
        private bool IsGetMapBlocks(RectangleF selRect)
        {
            if (MapIamge == null) return false;
            Size gIconSize = GetBlockSize();
            // An empty size arises only with no image, and the check also avoids dividing by zero
            // below.
            if (gIconSize == SizeF.Empty) return false;

            bool IsModify = false;
            // Integer division drops partial squares at the right and bottom edges. For example,
            // 4000/28 gives 142 columns.
            int goCount = MapIamge.Width / gIconSize.Width;
            int loCount = MapIamge.Height / gIconSize.Height;
            int gIndex = 0;
            for (int lo = 0; lo < loCount; lo++)
            {
                for (int go = 0; go < goCount; go++)
                {
                    // Each square starts 2 px inside its grid corner and ends on the next grid
                    // line, leaving a 2 px gap on its left and top.
                    int gap = 2;
                    RectangleF gRect;
                    gRect = new RectangleF();
                    gRect.X = go * gIconSize.Width + gap;
                    gRect.Y = lo * gIconSize.Height + gap;
                    gRect.Width = gIconSize.Width - gap;
                    gRect.Height = gIconSize.Height - gap;

                    // Add mode inserts intersecting indices that are not yet listed, and remove
                    // mode deletes listed ones. The result is true only if the list changed.
                    if (gRect.IntersectsWith(selRect))
                    {
                        if (rdoAddBlocks.Checked)
                        {
                            if (!LineBlocks.Contains(gIndex))
                            {
                                LineBlocks.Add(gIndex);
                                IsModify = true;
                            }
                        }
                        else
                        {
                            if (LineBlocks.Contains(gIndex))
                            {
                                LineBlocks.Remove(gIndex);
                                IsModify = true;
                            }
                        }
                    }
                    gIndex++;
                }
            }

            if (IsModify) LineBlocks.Sort();
            return IsModify;
        }



        //將選取的範圍做為Map背景圖的底色
        private void ShowMapBlocks()
        {
            // Recomputes the grid and its public counts, then repaints the shown image from
            // MapIamgeClone, which must hold the clean copy. All squares are outlined, and the
            // selected ones are filled.
            if (MapIamge == null) return;
            Size gIconSize = GetBlockSize();
            if (gIconSize == SizeF.Empty) return;

            List<RectangleF> gRectList = new List<RectangleF>();
            List<RectangleF> hRectList = new List<RectangleF>();

            BlocksWidthCount = MapIamge.Width / gIconSize.Width;
            BlocksHeightCount = MapIamge.Height / gIconSize.Height;
            BlockWidth = gIconSize.Width;
            int gIndex = 0;
            for (int lo = 0; lo < BlocksHeightCount; lo++)
            {
                for (int go = 0; go < BlocksWidthCount; go++)
                {
                    int gap = 2;
                    RectangleF gRect;
                    gRect = new RectangleF();
                    gRect.X = go * gIconSize.Width + gap;
                    gRect.Y = lo * gIconSize.Height + gap;
                    gRect.Width = gIconSize.Width - gap;
                    gRect.Height = gIconSize.Height - gap;

                    gRectList.Add(gRect);
                    if (LineBlocks.Contains(gIndex))
                    {
                        hRectList.Add(gRect);
                    }
                    gIndex++;
                }
            }

            if (gRectList.Count == 0) return;

            //產生路線圖
            using (Graphics g = Graphics.FromImage(MapIamge))
            {
                // The clean copy is drawn first so that earlier outlines and fills are wiped
                // before the new ones are drawn.
                g.DrawImage(MapIamgeClone, 0, 0);

                Pen p1 = new Pen(Color.MistyRose);
                g.DrawRectangles(p1, gRectList.ToArray());
                p1.Dispose();

                //將選取的方塊填色
                if (hRectList.Count > 0)
                {
                    SolidBrush brush1 = new SolidBrush(Color.Orange);
                    g.FillRectangles(brush1, hRectList.ToArray());
                    brush1.Dispose();
                }
            }
            // The background image was changed in place rather than replaced, so the panel must be
            // told to repaint.
            pnlMap.Invalidate();
        }

//===========  副程式: ICOM測試  =====
        public bool TEST_ICOM_ALARM
        {
            get { return _TEST_ICOM_ALARM; }
            set
            { 
                _TEST_ICOM_ALARM = value;
            }
        }
    }
}
