/*
 * Implements a map marker as a button-style checkbox on a parent panel. It draws a rotated, scaled
 * copy of its image and clips itself to the pixels that differ from the background colour.
 * Position and size are stored as fractions of the parent, so UpdateLocation and CreateIconRegion
 * can lay the icon out again after the parent resizes. Left-drag only records a target position,
 * which a 100 ms timer applies; release commits it and recomputes the fractional centre. Static
 * fields shared by every instance track the last selected icon, the source icon in apply mode and
 * the group-LED address that is flashing. Timers and the embedded LED button are released when the
 * handle is destroyed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace melreVan
{
    /// <summary>
    /// Event argument that carries a list of csMapIcon instances in ListData, which stays null
    /// until assigned.
    /// </summary>
    public class lstEventArgs : EventArgs
    {
        public lstEventArgs() : base() { }

        public List<csMapIcon> ListData { get; set; }
    }

    /// <summary>
    /// Uses Appearance.Button with AutoCheck off, so a click does not toggle Checked unless the
    /// ShowApplyMode setter turns AutoCheck on.
    /// </summary>
    public class csMapIcon : CheckBox
    {
        /// <summary>
        /// Disposes each timer and the LED button, then nulls them. After this, the null guards in
        /// IS_ALARM, the mouse handlers and LastSelectIcon turn those features into no-ops. A
        /// second call does nothing more because each step checks for null.
        /// </summary>
        private void freeObject()
        {
            if (_tmrAlarm != null)
            {
                _tmrAlarm.Dispose();
                _tmrAlarm = null;
            }
            if (_tmrSelected != null)
            {
                _tmrSelected.Dispose();
                _tmrSelected = null;
            }
            if (_tmrUpdateLocation != null)
            {
                _tmrUpdateLocation.Dispose();
                _tmrUpdateLocation = null;
            }
            FreeLedGrpCtrl();
            FreeTmrFlashLedGrp();
        }

        protected override void OnHandleDestroyed(EventArgs e)
        {
            base.OnHandleDestroyed(e);
            freeObject();
        }

        public enum enumMapIconType
        {
            CAR = 0, LED_PANEL = 1, GATE = 2, COUNTER = 3
        }

        /// <summary>
        /// Assigned only in the constructor; MapIconType exposes it read-only.
        /// </summary>
        private enumMapIconType _mapIconType = enumMapIconType.CAR;

        public enumMapIconType MapIconType
        {
            get { return _mapIconType; }
        }

        /// <summary>
        /// Cursor position in screen coordinates at the left press; the drag delta is measured
        /// against it.
        /// </summary>
        private Point mouseDownPoint;
        /// <summary>
        /// Control location at the press; new positions are this plus the cursor delta.
        /// </summary>
        private Point oldLocation;
        /// <summary>
        /// Target location during a drag; _tmrUpdateLocation_Tick and OnMouseUp copy it into
        /// Location.
        /// </summary>
        private Point lastLocation;
        /// <summary>
        /// True from a left press until the left release while CanMove is set; OnMouseMove moves
        /// only while it holds.
        /// </summary>
        private bool isMove;

        private int _angle = 0;

        /// <summary>
        /// Last rotated bitmap from CreateIconRegion; restored as Image after the alarm or
        /// selection blink has cleared it.
        /// </summary>
        private Image LastRegionImage = null;

        /// <summary>
        /// True only while CreateControlRegion runs; the blink code skips writing Image while it is
        /// set.
        /// </summary>
        private bool _IsCreateRegion = false;

        /// <summary>
        /// last_pic_width, last_pic_height and last_angle cache the last rendered size and angle.
        /// RotateImg returns null when they match, and ReSizeLedGrpCtrl and ModifyApplyBorderSize
        /// size from them.
        /// </summary>
        private int last_pic_width = 0;
        private int last_pic_height = 0;
        private int last_angle = 0;

        private Timer _tmrUpdateLocation = null;

        private Size _IconSize = Size.Empty;

        /// <summary>
        /// IconSize clamps each side to the range 5..300.
        /// </summary>
        private const int IconSizeMax = 300;
        private const int IconSizeMin = 5;

        private Boolean _IS_ALARM = false;

        private Timer _tmrAlarm = null;

        /// <summary>
        /// Creates four timers, but only _tmrFlashLedGrp starts enabled. The alarm, selection and
        /// drag timers stay off until IS_ALARM, LastSelectIcon or OnMouseDown enable them.
        /// </summary>
        public csMapIcon(enumMapIconType mapIconType)
            : base()
        {
            _mapIconType = mapIconType;
            this.Cursor = Cursors.Hand;
            Appearance = Appearance.Button;
            this.AutoSize = false;
            AutoCheck = false;
            this.FlatAppearance.BorderColor = Color.Green;
            this.FlatAppearance.BorderSize = 1;
            this.FlatStyle = FlatStyle.Flat;
            this.Font = new System.Drawing.Font("新細明體", 8F, FontStyle.Regular);
            this.ForeColor = Color.Black;
            this.BackColor = Color.GreenYellow;
            this.ImageAlign = ContentAlignment.MiddleCenter;
            this.TextAlign = ContentAlignment.MiddleCenter;
            this.TextImageRelation = TextImageRelation.Overlay;
            _tmrAlarm = new System.Windows.Forms.Timer();
            // One Image toggle per tick, so a full alarm blink cycle takes one second.
            _tmrAlarm.Interval = 500;
            _tmrAlarm.Tick += new EventHandler(_tmrAlarm_Tick);

            _tmrSelected = new System.Windows.Forms.Timer();
            _tmrSelected.Interval = 500;
            _tmrSelected.Tick += new EventHandler(_tmrSelected_Tick);

            _tmrUpdateLocation = new Timer();
            // Drag moves are applied at most once per 100 ms, not on every mouse-move event.
            _tmrUpdateLocation.Interval = 100;
            _tmrUpdateLocation.Tick +=new EventHandler(_tmrUpdateLocation_Tick);

            InitLedGrpCtrl();
            InitTmrFlashLedGrp();
        }

        /// <summary>
        /// Out-of-range values reset to 0 rather than wrapping: -10 and 370 both become 0.
        /// </summary>
        public int Angle
        {
            get
            {
                return _angle;
            }
            set
            {
                if (value < 0) value = 0;
                if (value >= 360) value = 0;
                _angle = value;
            }
        }

        /// <summary>
        /// Order matters. RotateImg updates last_pic_width, which ModifyApplyBorderSize reads.
        /// CreateControlRegion then resizes the control, and only after that can ReSizeLedGrpCtrl
        /// centre the LED button. A null from RotateImg (no image, no scale, no parent, zero size,
        /// or unchanged size and angle) leaves everything as it was.
        /// </summary>
        public void CreateIconRegion()
        {
            Image img_new = RotateImg();
            if (img_new != null)
            {
                LastRegionImage = img_new;
                ModifyApplyBorderSize();
                _IsCreateRegion = true;
                csMapIcon.CreateControlRegion(this, (Bitmap)img_new);
                _IsCreateRegion = false;
                ReSizeLedGrpCtrl();
            }
        }

        //把照片轉向, 並回傳轉向之後的照片
        private Image RotateImg()
        {
            if (this.IconImage == null) return null;
            if (this.IconScaleSize == SizeF.Empty) return null;
            if (this.Parent == null) return null;
            // Pixel size comes from the fractions and the current parent size, e.g. a 0.05 x 0.1
            // scale on an 800x600 parent gives 40x60.
            int pic_Width = (int)(this.IconScaleSize.Width * this.Parent.Width);
            int pic_Height = (int)(this.IconScaleSize.Height * this.Parent.Height);
            if ((pic_Width == 0) || (pic_Height == 0)) return null;
            // Skips rendering when nothing changed since the last call. Forcing a redraw needs a
            // different size or angle.
            if ((pic_Width == last_pic_width) && (pic_Height == last_pic_height) && (last_angle == Angle)) return null;
            last_pic_width = pic_Width;
            last_pic_height = pic_Height;
            last_angle = this.Angle;

            //設定轉換矩陣
            Matrix matrix = new Matrix();
            // Matrix.Scale defaults to prepend, so points are scaled by 1.1 and then rotated about
            // the centre. For 40x60 at 0 degrees the bounds are 44x66; at 90 degrees they are
            // 66x44.
            matrix.RotateAt(this.Angle, new PointF(pic_Width / 2, pic_Height / 2), MatrixOrder.Append);
            matrix.Scale(1.1f, 1.1f);
            
            //計算轉換後的影象大小. 之後用此區域新增一新影象
            GraphicsPath path = new GraphicsPath();
            path.AddRectangle(new RectangleF(0.0f, 0.0f, pic_Width, pic_Height));
            RectangleF rect = path.GetBounds(matrix);
            // The bitmap has the bounds' size truncated to integers and is never smaller than the
            // rotated image.
            Bitmap rotatedBmp = new Bitmap((int)rect.Width, (int)rect.Height);

            //設定繪圖區域
            Graphics g = Graphics.FromImage(rotatedBmp);
            // The 1.1 scale leaves a margin around the drawn image, so the top-left pixel keeps
            // this clear colour. CalculateControlGraphicsPath treats that colour as background.
            g.Clear(Color.FromArgb(32, Color.White));
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

            //移動影象, 使影象保留於新區域的中間
            Point offset = new Point((int)((rect.Width - pic_Width) / 2), (int)((rect.Height - pic_Height) / 2));
            Rectangle rectangle = new Rectangle(offset.X, offset.Y, pic_Width, pic_Height);
            Point center = new Point(rectangle.X + rectangle.Width / 2, rectangle.Y + rectangle.Height / 2);
            // Translating to the centre, rotating, then translating back rotates the drawing about
            // the rectangle's own centre. The 40x60 example then covers x 3..63 and y 2..42 inside
            // 66x44.
            g.TranslateTransform(center.X, center.Y);
            g.RotateTransform(this.Angle);
            g.TranslateTransform(-center.X, -center.Y);

            //轉繪並回傳此影象
            g.DrawImage(this.IconImage, rectangle);
            g.ResetTransform();
            g.Save();
            g.Dispose();
            path.Dispose();
            return rotatedBmp;
        }

        /// <summary>
        /// Keeps the control's centre fixed while resizing it to the bitmap. For example, Left 100
        /// with Width 40 and a 66-wide bitmap gives Left = 100 + 20 - 33 = 87. The cast throws
        /// InvalidCastException for a control that is not a CheckBox.
        /// </summary>
        protected static void CreateControlRegion(Control control, Bitmap bitmap)
        {
            if ((control == null) || (bitmap == null)) return;
            control.Left += control.Width / 2 - bitmap.Width / 2;
            control.Top += control.Height / 2 - bitmap.Height / 2;
            control.Width = bitmap.Width;
            control.Height = bitmap.Height;
            CheckBox chkBox = (CheckBox)control;
            chkBox.Image = bitmap;
            GraphicsPath path = CalculateControlGraphicsPath(bitmap);
            chkBox.Region = new Region(path);
        }

        /// <summary>
        /// Builds the clip region row by row. Every horizontal run of pixels that differ from the
        /// top-left pixel's colour becomes a one-pixel-high rectangle. The match is exact ARGB
        /// equality, so edge pixels that differ only slightly count as part of the icon. GetPixel
        /// is called for every pixel, so cost grows with bitmap area.
        /// </summary>
        protected static GraphicsPath CalculateControlGraphicsPath(Bitmap bitmap)
        {
            GraphicsPath graphicsPath = new GraphicsPath();
            Color colorTransparent = bitmap.GetPixel(0, 0);
            int colOpaquePixel = 0;
            for (int row = 0; row < bitmap.Height; row++)
            {
                colOpaquePixel = 0;
                for (int col = 0; col < bitmap.Width; col++)
                {
                    if (bitmap.GetPixel(col, row) != colorTransparent)
                    {
                        colOpaquePixel = col;
                        int colNext = col;
                        colNext = colOpaquePixel;
                        for (; colNext < bitmap.Width; colNext++)
                            if (bitmap.GetPixel(colNext, row) == colorTransparent)
                            {
                                break;
                            }
                        // colNext is the first background pixel after the run, or Width. For a row
                        // B X X B the run starts at 1 with width 2; col becomes 3, and the loop
                        // increment moves to 4.
                        graphicsPath.AddRectangle(new Rectangle(colOpaquePixel, row, colNext - colOpaquePixel, 1));
                        col = colNext;
                    }
                }
            }
            return graphicsPath;
        }

        private void _tmrUpdateLocation_Tick(object sender, EventArgs e)
        {
            // Applies the drag target recorded by OnMouseMove; does nothing while the target
            // equals the current location.
            if (this.Location != lastLocation) this.Location = lastLocation;
        }

        /// <summary>
        /// Gates dragging, and also selects how the selection blink looks in SetIconSelectMode.
        /// </summary>
        public Boolean CanMove { get; set; }
        
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (!CanMove) return;
            if (_tmrUpdateLocation == null) return;
            if (e.Button == MouseButtons.Left)
            {
                // Screen coordinates are used because the control moves during the drag, so
                // control-relative mouse positions would shift under the cursor.
                mouseDownPoint.X = Cursor.Position.X;
                mouseDownPoint.Y = Cursor.Position.Y;
                oldLocation = this.Location;
                lastLocation = this.Location;
                isMove = true;
                // Focus and BringToFront make the dragged icon draw above its siblings.
                this.Focus();
                this.BringToFront();

                this._tmrUpdateLocation.Enabled = true;
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (!CanMove) return;
            // base.OnMouseMove is reached only inside this branch, so MouseMove subscribers get
            // events only during a drag.
            if (e.Button == MouseButtons.Left && isMove)//判斷按下左鍵並且開啟移動狀態 
            {
                // Example: press at screen (500,300) with Location (100,80); cursor now at
                // (530,290) gives target (130,70) before clamping.
                int xDiff = Cursor.Position.X - mouseDownPoint.X;
                int yDiff = Cursor.Position.Y - mouseDownPoint.Y;
                int x = oldLocation.X + xDiff;
                int y = oldLocation.Y + yDiff;
                checkIconLocation(ref x, ref y);

                Point newLocation = new Point(x, y);
                if (lastLocation != newLocation)
                {
                    lastLocation = newLocation;
                }
                base.OnMouseMove(e);
            }
        }

        /// <summary>
        /// Stops the timer, applies any pending target, then stores the centre as a fraction of the
        /// parent. For Left 130, Width 40 and a parent width of 800: (130 + 20) / 800 = 0.1875.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (!CanMove) return;
            if (_tmrUpdateLocation == null) return;
            if (e.Button == MouseButtons.Left)
            {
                isMove = false;
                this._tmrUpdateLocation.Enabled = false;
                if (this.Location != lastLocation) this.Location = lastLocation;
                if (this.Parent != null)
                {
                    this.IconScaleLocation = new System.Drawing.PointF((this.Left + this.Width / 2F) / this.Parent.Width, (this.Top + this.Height / 2F) / this.Parent.Height);
                }
            }
        }

        /// <summary>
        /// Clamps the top-left corner so the icon stays inside the parent; Parent must not be null.
        /// When the icon is wider or taller than the parent, the right or bottom clamp runs last
        /// and can make the coordinate negative.
        /// </summary>
        private void checkIconLocation(ref int x, ref int y)
        {
            if (x < 0) x = 0;
            if (y < 0) y = 0;
            if (x + this.Width > this.Parent.Width)
            {
                x = this.Parent.Width - this.Width;
            }
            if (y + this.Height > this.Parent.Height)
            {
                y = this.Parent.Height - this.Height;
            }
        }

        /// <summary>
        /// Centre of the icon as a fraction of the parent's size; written on drop and read by
        /// UpdateLocation.
        /// </summary>
        public PointF IconScaleLocation { get; set; }

        /// <summary>
        /// Size as a fraction of the parent; RotateImg multiplies it by the parent size.
        /// SizeF.Empty stops rendering.
        /// </summary>
        public SizeF IconScaleSize { get; set; }

        /// <summary>
        /// After clamping, IconScaleSize is derived from the parent's background image pixels only
        /// when the parent is a Panel with a BackgroundImage. Setting IconSize before the icon has
        /// such a parent leaves IconScaleSize unchanged. Example: 40x30 on a 1600x1200 background
        /// gives 0.025 x 0.025, which renders as 20x15 on an 800x600 panel.
        /// </summary>
        public Size IconSize
        {
            get { return _IconSize; }
            set { 
                _IconSize = value;
                if (_IconSize.Width < IconSizeMin) _IconSize.Width = IconSizeMin;
                if (_IconSize.Height < IconSizeMin) _IconSize.Height = IconSizeMin;
                if (_IconSize.Width > IconSizeMax) _IconSize.Width = IconSizeMax;
                if (_IconSize.Height > IconSizeMax) _IconSize.Height = IconSizeMax;
                if (this.Parent != null && this.Parent is Panel)
                {
                    if (this.Parent.BackgroundImage != null)
                    {
                        this.IconScaleSize = new SizeF((float)_IconSize.Width / (float)this.Parent.BackgroundImage.Width, (float)_IconSize.Height / (float)this.Parent.BackgroundImage.Height);
                    }
                }
            }
        }

        public Image IconImage { get; set; }

        /// <summary>
        /// Converts the stored centre fraction back to a top-left position, e.g. 0.1875 * 800 - 40
        /// / 2 = 130, then clamps it. Runs only when the parent is a Panel with a background image.
        /// </summary>
        public void UpdateLocation()
        {
            if (this.Parent != null && this.Parent is Panel)
            {
                if (this.Parent.BackgroundImage != null)
                {
                    Point newLocation = new Point((int)(this.IconScaleLocation.X * this.Parent.Width - this.Size.Width / 2), (int)(this.IconScaleLocation.Y * this.Parent.Height - this.Size.Height / 2));
                    if (this.Location != newLocation)
                    {
                        int x = newLocation.X;
                        int y = newLocation.Y;
                        checkIconLocation(ref x, ref y);
                        // This local shadows the drag-target field, so the field is left untouched
                        // here.
                        Point lastLocation = new Point(x,y);
                        if (this.Location != lastLocation)
                        {
                            this.Location = lastLocation;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Image shown on alternate alarm ticks; while it is null the alarm timer runs but changes
        /// nothing.
        /// </summary>
        public Image ALARM_Image { get; set; }

        public Boolean IS_ALARM
        {
            get
            {
                return _IS_ALARM;
            }
            // Ignored once the alarm timer has been freed. Clearing the alarm restores
            // LastRegionImage at once instead of waiting for the next tick.
            set
            {
                if (_tmrAlarm == null) return;
                _IS_ALARM = value;
                _tmrAlarm.Enabled = _IS_ALARM;
                if (!_IS_ALARM)
                {
                    if (LastRegionImage != null)
                    {
                        if (!_IsCreateRegion) this.Image = LastRegionImage;
                    }
                }
            }
        }

        /// <summary>
        /// Each tick swaps Image between null and ALARM_Image, so the first tick after the region
        /// image blanks it. Exceptions are caught and dropped, so one failed tick does not stop
        /// later ones.
        /// </summary>
        private void _tmrAlarm_Tick(object sender, EventArgs e)
        {
            try
            {
                if (IS_ALARM)
                {
                    if (ALARM_Image != null)
                    {
                        if (this.Image != null)
                        {
                            if (!_IsCreateRegion) this.Image = null;
                        }
                        else
                        {
                            if (!_IsCreateRegion) this.Image = ALARM_Image;
                        }
                    }
                }
                else
                {
                    _tmrAlarm.Enabled = false;
                    if (LastRegionImage != null)
                    {
                        if (!_IsCreateRegion) this.Image = LastRegionImage;
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        //小燈鈕
        private Boolean _LedGrpEnabled = false;

        /// <summary>
        /// Shows or hides the LED button; the flash timer also does nothing while this is false.
        /// </summary>
        public Boolean LedGrpEnabled
        {
            get
            {
                return _LedGrpEnabled;
            }
            set
            {
                _LedGrpEnabled = value;
                _btnGrpLed.Visible = _LedGrpEnabled;
            }
        }
        /// <summary>
        /// Shared by all instances: clicking any icon's LED button sets it, and every enabled icon
        /// whose LedGrpIP matches then flashes. Empty means no group flashes.
        /// </summary>
        private static String FlashLedGrpIP = "";

        /// <summary>
        /// The count is decremented after each toggle and resets once below zero, so a flash lasts
        /// 31 toggles, about 15.5 seconds at 500 ms.
        /// </summary>
        private const int GroupLedFlashCountMax = 30;

        public String LedGrpIP { get; set; }

        /// <summary>
        /// GetBtnColor maps only None through Black. Every other member falls through to
        /// OkBtnColor.
        /// </summary>
        public enum enumLedColor : int
        {
            None = 0, Red = 1, Green = 2, Blue = 3, Yellow = 4, Purple = 5, White = 6, Orange = 7, Pink = 8, Black = 9,
            Red1 = 17, Green1 = 18, Blue1 = 19, Yellow1 = 20, Purple1 = 21, White1 = 22, Orange1 = 23, Pink1 = 24,
            Red2 = 33, Green2 = 34, Blue2 = 35, Yellow2 = 36, Purple2 = 37, White2 = 38, Orange2 = 39, Pink2 = 40,
            AutoCTRL = 255
        }

        private enumLedColor _grp_led_state = enumLedColor.None;

        public enumLedColor grp_led_state
        {
            get { return _grp_led_state; }
            // Repaints the LED button at once from the new state.
            set
            {
                _grp_led_state = value;
                this._btnGrpLed.BackColor = GetBtnColor(_grp_led_state);
            }
        }

        /// <summary>
        /// Blocks the calling thread for 500 ms before repainting; does nothing while the LED group
        /// is disabled.
        /// </summary>
        public void UpdateGrpLedColor()
        {
            if (LedGrpEnabled)
            {
                System.Threading.Thread.Sleep(500);
                this._btnGrpLed.BackColor = GetBtnColor(_grp_led_state);
            }
        }

        /// <summary>
        /// None maps to FailBtnColor, Green to GreenYellow, and any unlisted value to OkBtnColor.
        /// </summary>
        public static Color GetBtnColor(enumLedColor led_state)
        {
            Color btnColor = OkBtnColor;
            switch (led_state)
            {
                case enumLedColor.None:
                    btnColor = FailBtnColor;
                    break;
                case enumLedColor.Red:
                    btnColor = Color.Red;
                    break;
                case enumLedColor.Green:
                    btnColor = Color.GreenYellow;
                    break;
                case enumLedColor.Blue:
                    btnColor = Color.Blue;
                    break;
                case enumLedColor.Yellow:
                    btnColor = Color.Yellow;
                    break;
                case enumLedColor.Purple:
                    btnColor = Color.Purple;
                    break;
                case enumLedColor.White:
                    btnColor = Color.White;
                    break;
                case enumLedColor.Orange:
                    btnColor = Color.Orange;
                    break;
                case enumLedColor.Pink:
                    btnColor = Color.Pink;
                    break;
                case enumLedColor.Black:
                    btnColor = Color.Black;
                    break;
                case enumLedColor.AutoCTRL:
                    break;
            }
            return btnColor;
        }

        private int GroupLedFlashCount = GroupLedFlashCountMax;

        private Timer _tmrFlashLedGrp = null;

        /// <summary>
        /// Each icon's own timer checks the shared address and keeps its own count. The first icon
        /// whose count drops below zero clears the address. Other icons in the same group then take
        /// the else branch on their next tick, which shows the button and resets their count.
        /// </summary>
        private void _tmrFlashLedGrp_Tick(object sender, EventArgs e)
        {
            if (LedGrpEnabled)
            {
                if (!String.IsNullOrEmpty(FlashLedGrpIP) && (LedGrpIP == FlashLedGrpIP))
                {
                    if (_btnGrpLed != null)
                    {
                        _btnGrpLed.Visible = !_btnGrpLed.Visible;
                    }
                    GroupLedFlashCount--;
                    if (GroupLedFlashCount < 0)
                    {
                        FlashLedGrpIP = "";
                        GroupLedFlashCount = GroupLedFlashCountMax;
                        _btnGrpLed.Visible = true;
                    }
                }
                else
                {
                    if (_btnGrpLed != null) _btnGrpLed.Visible = true;
                    GroupLedFlashCount = GroupLedFlashCountMax;
                }
            }
        }

        /// <summary>
        /// Starts enabled and ticks from construction until FreeTmrFlashLedGrp runs.
        /// </summary>
        private void InitTmrFlashLedGrp()
        {
            if (_tmrFlashLedGrp == null)
            {
                _tmrFlashLedGrp = new Timer();
                _tmrFlashLedGrp.Interval = 500;
                _tmrFlashLedGrp.Enabled = true;
                _tmrFlashLedGrp.Tick += new EventHandler(_tmrFlashLedGrp_Tick);
            }
        }

        private void FreeTmrFlashLedGrp()
        {
            if (_tmrFlashLedGrp != null)
            {
                _tmrFlashLedGrp.Tick -= new EventHandler(_tmrFlashLedGrp_Tick);
                _tmrFlashLedGrp.Dispose();
                _tmrFlashLedGrp = null;
            }
        }

        /// <summary>
        /// Sizes the button to a third of the image width and a fifth of its height, centred on the
        /// control. A 40x60 image in a 66x44 control gives 13x12 at (27,16).
        /// </summary>
        private void ReSizeLedGrpCtrl()
        {
            if (_btnGrpLed == null) return;
            _btnGrpLed.Size = new System.Drawing.Size(last_pic_width / 3, last_pic_height / 5);
            _btnGrpLed.Location = new Point(this.Width / 2 - _btnGrpLed.Width / 2, this.Height / 2 - _btnGrpLed.Height / 2);
        }

        private void _lblGrpLedCtrl_Click(object sender, EventArgs e)
        {
            // Starts the flash for every icon with the same LedGrpIP, including this one.
            FlashLedGrpIP = LedGrpIP;
        }

        /// <summary>
        /// Adds the button as a hidden 8x8 child; LedGrpEnabled shows it, and ReSizeLedGrpCtrl
        /// resizes it after each region update.
        /// </summary>
        private void InitLedGrpCtrl()
        {

            _btnGrpLed = new Button();
            _btnGrpLed.AutoSize = false;
            _btnGrpLed.Size = new System.Drawing.Size(8, 8);
            _btnGrpLed.Location = new System.Drawing.Point(0, 0);
            _btnGrpLed.BackColor = Color.White;
            _btnGrpLed.Visible = false;
            _btnGrpLed.Click += _lblGrpLedCtrl_Click;
            this.Controls.Add(_btnGrpLed);
        }

        private void FreeLedGrpCtrl()
        {
            if (_btnGrpLed != null)
            {
                _btnGrpLed.Click -= _lblGrpLedCtrl_Click;
                _btnGrpLed.Dispose();
                _btnGrpLed = null;
            }
        }

        /// <summary>
        /// Static and writable, so a change affects every icon's later GetBtnColor results.
        /// </summary>
        public static Color OkBtnColor = Color.GreenYellow;

        public static Color FailBtnColor = Color.Silver;

        /// <summary>
        /// At most one icon at a time, chosen and released in the ShowApplyMode setter.
        /// </summary>
        private static csMapIcon _SrcApplyIcon = null;

        public static csMapIcon SrcApplyIcon { get { return _SrcApplyIcon; } }

        /// <summary>
        /// In apply mode, the source icon and checked icons get a border of 5/12 of the image width
        /// (40 px gives 16). All others get 1.
        /// </summary>
        private void ModifyApplyBorderSize()
        {
            if (ShowApplyMode)
            {
                if (this.Equals(_SrcApplyIcon))
                {
                    this.FlatAppearance.BorderSize = (int)((float)last_pic_width / 12F * 5F);
                }
                else if (this.Checked) this.FlatAppearance.BorderSize = (int)((float)last_pic_width / 12F * 5F);
                else this.FlatAppearance.BorderSize = 1;
            }
            else
            {
                this.FlatAppearance.BorderSize = 1;
            }
        }

        private Boolean _ShowApplyMode = false;

        public Boolean ShowApplyMode
        {
            get { return _ShowApplyMode; }
            // Meant to be set on each icon in turn. With no selected icon it only clears Checked
            // and AutoCheck. When turned on, the selected icon becomes the source with a cyan
            // border, but only if no source exists yet; it returns early and keeps AutoCheck off.
            // Other icons get AutoCheck so a click toggles Checked. When turned off, the source
            // gets its green border back and is released; others are unchecked.
            set
            {
                _ShowApplyMode = value;
                if (LastSelectIcon == null)
                {
                    this.AutoCheck = false;
                    this.Checked = false;
                }
                else
                {
                    if (value)
                    {
                        if ((_SrcApplyIcon == null) && this.Equals(LastSelectIcon))
                        {
                            _SrcApplyIcon = LastSelectIcon;
                            _SrcApplyIcon.FlatAppearance.BorderColor = Color.Cyan;
                            _SrcApplyIcon.ModifyApplyBorderSize();
                            return;
                        }
                    }
                    else
                    {
                        if ((_SrcApplyIcon != null) && this.Equals(_SrcApplyIcon))
                        {
                            _SrcApplyIcon.FlatAppearance.BorderColor = Color.Green;
                            _SrcApplyIcon.ModifyApplyBorderSize();
                            _SrcApplyIcon = null;
                            return;
                        }
                    }
                    this.AutoCheck = _ShowApplyMode;
                    if (!this.AutoCheck) this.Checked = false;
                }
            }
        }

        /// <summary>
        /// A checked icon gets a red border and an unchecked one green, and the border width is
        /// recomputed for apply mode.
        /// </summary>
        protected override void OnCheckedChanged(EventArgs e)
        {
            base.OnCheckedChanged(e);
            this.FlatAppearance.BorderColor = this.Checked ? Color.Red : Color.Green;
            ModifyApplyBorderSize();
        }

        private static csMapIcon _lastSelectIcon = null;

        /// <summary>
        /// Stops the previous icon's blink and restores its normal look before switching, then
        /// starts the new icon's 500 ms blink. Assigning null only stops the previous one. Icons
        /// whose timers are freed are skipped.
        /// </summary>
        public static csMapIcon LastSelectIcon
        {
            get
            {
                return _lastSelectIcon;
            }
            set
            {
                if ((_lastSelectIcon != null) && (_lastSelectIcon._tmrSelected != null))
                {
                    _lastSelectIcon._tmrSelected.Enabled = false;
                    _lastSelectIcon.SetIconSelectMode = false;
                }
                _lastSelectIcon = value;
                if ((_lastSelectIcon != null) && (_lastSelectIcon._tmrSelected != null))
                {
                    _lastSelectIcon._tmrSelected.Enabled = true;
                }
            }
        }

        private Boolean _setIconSelectMode = false;

        private Boolean SetIconSelectMode
        {
            get
            {
                return _setIconSelectMode;
            }
            // Movable icons blink their background between red and GreenYellow. Fixed icons blink
            // by hiding Image and turning the text red, and restore both when the mode is false.
            // While an alarm is active this returns early, so the alarm blink owns Image. With no
            // LastRegionImage, both states hide the image.
            set
            {
                _setIconSelectMode = value;
                if (CanMove)
                {
                    if (_setIconSelectMode) this.BackColor = Color.Red;
                    else this.BackColor = Color.GreenYellow;
                }
                else
                {
                    if (IS_ALARM) return;
                    if (!_setIconSelectMode && LastRegionImage != null)
                    {
                        if (!_IsCreateRegion) this.Image = LastRegionImage;
                        this.ForeColor = System.Drawing.Color.Black;
                    }
                    else
                    {
                        if (!_IsCreateRegion) this.Image = null;
                        this.ForeColor = System.Drawing.Color.Red;
                    }
                }
            }
        }

        private Timer _tmrSelected = null;

        private void _tmrSelected_Tick(object sender, EventArgs e)
        {
            // Flips the mode every 500 ms while this icon is LastSelectIcon.
            SetIconSelectMode = !SetIconSelectMode;
        }

        /// <summary>
        /// Created by the constructor as a child of this icon and nulled by freeObject.
        /// </summary>
        private Button _btnGrpLed = null;
    }
}
