/*
 * Edits IVS detection settings for the types present in the definitions map passed to the
 * constructor. Each type gets a CIVSInfo that bundles its settings, its radio button and tab page,
 * and the polygon or rectangle manager that draws and edits its regions on picView. LPR regions
 * are kept apart and edited on picView1. Picking an entry in the detection combo box or a radio
 * button selects a tab whose header is hidden. Selecting a tab rebuilds the managers and the ROI
 * list, then loads the selected region into the controls. User edits write into the region objects
 * and set each type's changed flag, which the host reads through IVSSettings, SettingsChanged,
 * CurrentDetections and CurDetectionsChanged.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using libIVSDataStruct;
using libPolygon;
using System.Linq;
using libTools;


namespace libDeviceSetupUI
{
    public partial class frmIVSSetup : Form
    {
        /// <summary>
        /// The caller owns the definitions map and the form keeps a reference to it. The order of
        /// the Init calls matters: InitSupportDetections fills the combo box and sets
        /// _enableLPRSettings. InitCurrentDetections selects a combo entry, and InitIVSInfo reads
        /// _enableLPRSettings to decide whether to create the LPR info.
        /// </summary>
        public frmIVSSetup(Dictionary<IVSTypes, CIVSDefinations> defMap)
        {
            definations = defMap;

            InitializeComponent();

            // A fixed tab size of 0 by 1 pixels hides the tab headers, so pages can only be
            // switched in code, through the radio buttons or the combo box.
            tabMainItems.SizeMode = TabSizeMode.Fixed;
            tabMainItems.ItemSize = new Size(0, 1);

            InitSupportDetections();
            InitCurrentDetections();
            InitPageMap();
            InitIVSInfo();

            // Each picture box gets its own overlay label, which draws the selected region's
            // number when showIndexMode is Current.
            InitIndexLabel(ref _lblIndex, picView);
            InitIndexLabel(ref _lblIndex1, picView1);

            // Both rule combo boxes get the same item list. Their handlers return early while the
            // form is not yet visible, so these selections write nothing.
            InitFlameRules(cboFlameFireRule);
            InitFlameRules(cboFlameSmokeRule);
        }
        #region Indexes
        /// <summary>
        /// Keyed by every type the device supports. Only keys present here get a combo entry, a
        /// CIVSInfo or a visible tampering group.
        /// </summary>
        public Dictionary<IVSTypes, CIVSDefinations> definations = null;
        /// <summary>
        /// Holds one CIVSInfo per supported type except LPR, including Tampering, which has no
        /// button or page.
        /// </summary>
        Dictionary<IVSTypes, CIVSInfo> _IVSInfo = null;
        /// <summary>
        /// Created only when LPR is supported. Its regions are edited in the right-hand column:
        /// picView1, lstROI1 and the LPR settings panel.
        /// </summary>
        CIVSInfo _LPR_IVS_Info = null;
        /// <summary>
        /// Maps each tab page to its type so that _curIVSInfo can be worked out from
        /// tabMainItems.SelectedTab.
        /// </summary>
        Dictionary<TabPage, IVSTypes> _pageMap = null;
        bool _enableLPRSettings = false;
        CIVSCurrentDetections _curDetections = null;
        /// <summary>
        /// Set when the combo box or the tampering checkbox changes _curDetections. This flag is
        /// separate from the per-type changed flags.
        /// </summary>
        bool _curDetectionsChanged = false;
        ShowIndexModes _showIndexModes = ShowIndexModes.All;
        #endregion
        #region Property
        public PictureBox PicView
        {
            get { return picView; }
        }
        public PictureBox PicView1
        {
            get { return picView1; }
        }
        /// <summary>
        /// Returns the live settings object for a type, not a copy, or null when the type was not
        /// set up. LPR is looked up in its own field because it is not stored in _IVSInfo.
        /// </summary>
        public CIVSSettings IVSSettings(IVSTypes ivsType)
        {
            if (ivsType == IVSTypes.LPR)
            {
                if (_LPR_IVS_Info == null) return null;
                return _LPR_IVS_Info.ivsSet;
            }
            if (!_IVSInfo.ContainsKey(ivsType)) return null;
            return _IVSInfo[ivsType].ivsSet;
        }
        /// <summary>
        /// Stores a clone, so later edits in the form never touch the caller's object. Assigning
        /// through the ivsSet setter also resets changed to false and redraws any open manager. A
        /// null argument or an unsupported type is ignored.
        /// </summary>
        public void CloneIVSSettings(IVSTypes ivsType, CIVSSettings settings)
        {
            if (settings == null) return;
            if (ivsType == IVSTypes.LPR)
            {
                if (_LPR_IVS_Info == null) return;
                _LPR_IVS_Info.ivsSet = (CIVSSettings)settings.Clone();
                return;
            }
            if (!_IVSInfo.ContainsKey(ivsType)) return;
            _IVSInfo[ivsType].ivsSet = (CIVSSettings)settings.Clone();

            // Tampering has no ROI page, so its sensitivity is pushed into the scroll bar here.
            // Setting Value raises ValueChanged, which updates the label, but not Scroll, so the
            // settings are not marked changed.
            if (ivsType == IVSTypes.Tampering)
            {
                hsbCameraTamperingSensitivity.Value = _IVSInfo[ivsType].ivsSet.cameraTamperingSensitivity;
            }

        }
        public bool SettingsChanged(IVSTypes ivsType)
        {
            if (ivsType == IVSTypes.LPR)
            {
                if (_LPR_IVS_Info == null) return false;
                return _LPR_IVS_Info.changed;
            }
            if (!_IVSInfo.ContainsKey(ivsType)) return false;
            return _IVSInfo[ivsType].changed;
        }
        /// <summary>
        /// Resolves the selected tab to its type and then to its info. The result is null when the
        /// tab's type is not in _IVSInfo, for example when tabMainItems still shows a page for an
        /// unsupported type.
        /// </summary>
        CIVSInfo _curIVSInfo
        {
            get
            {
                if (!_pageMap.ContainsKey(tabMainItems.SelectedTab)) return null;
                if (!_IVSInfo.ContainsKey(_pageMap[tabMainItems.SelectedTab])) return null;
                return _IVSInfo[_pageMap[tabMainItems.SelectedTab]];
            }
        }
        CIVSInfo _LPR_IVSInfo { get { return _IVSInfo[IVSTypes.LPR]; } }
        public CIVSCurrentDetections CurrentDetections { get { return _curDetections; } }
        /// <summary>
        /// Replaces the detections with a clone and re-selects the combo box from it. If the combo
        /// index actually changes, its handler runs. For a stored LPR entry shown as Occupied, that
        /// handler replaces LPR with Occupied in the list and sets CurDetectionsChanged.
        /// </summary>
        public void CloneCurrentDetections(CIVSCurrentDetections value)
        {
            _curDetections = (CIVSCurrentDetections)value.Clone();
            InitCurrentDetections();
        }
        public bool CurDetectionsChanged { get { return _curDetectionsChanged; } }

        public event EventHandler RequiringOccupiedCurrentValue;
        public event EventHandler ApplySettings;

        /// <summary>
        /// Setting this immediately refreshes both index overlays and the name display on the
        /// current and LPR shapes.
        /// </summary>
        public ShowIndexModes showIndexMode
        {
            get { return _showIndexModes; }
            set
            {
                _showIndexModes = value;
                UpdateShowIndexMode();
            }
        }
        #endregion
        #region Methods
        /// <summary>
        /// With All, region names are drawn on the shapes and the overlay labels are hidden. With
        /// Current, only the overlay number of the selected region is shown. With none, neither is
        /// shown.
        /// </summary>
        private void UpdateShowIndexMode()
        {
            UpdateIndexLabel(_lblIndex, lstROI.SelectedIndex);
            UpdateIndexLabel(_lblIndex1, lstROI1.SelectedIndex);

            if (_curIVSInfo != null)
            {
                _curIVSInfo.showName = _showIndexModes == ShowIndexModes.All;
            }
            if (_LPR_IVS_Info != null)
            {
                _LPR_IVS_Info.showName = _showIndexModes == ShowIndexModes.All;
            }
        }
        Label _lblIndex = null;
        Label _lblIndex1 = null;
        /// <summary>
        /// The label starts hidden and sits at the back of the picture box's child controls. Its
        /// shape is set later through Region in UpdateIndexLabel.
        /// </summary>
        private void InitIndexLabel(ref Label label, PictureBox parentPic)
        {
            label = new Label();
            label.AutoSize = false;
            label.Margin = new Padding(0);
            label.Text = string.Empty;
            label.BackColor = Color.Red;
            label.Visible = false;
            parentPic.Controls.Add(label);
            label.SendToBack();
        }
        /// <summary>
        /// The label is hidden when nothing is selected or the mode is not Current. Otherwise it
        /// covers the whole picture box and is clipped to the outline of the 1-based region number,
        /// so only a red outline of the digits shows over the video. For a 480 by 360 view,
        /// fontSize is 270 and the text is shifted by (105, 45).
        /// </summary>
        private void UpdateIndexLabel(Label label, int index)
        {
            if (index < 0 || _showIndexModes != ShowIndexModes.Current)
            {
                label.Visible = false;
                return;
            }
            string text = (index + 1).ToString();
            // Disposes the previous clipping region before it is replaced so that repeated
            // selections do not keep old GDI regions alive.
            if (label.Region != null) label.Region.Dispose();
            label.SetBounds(0, 0, label.Parent.ClientSize.Width, label.Parent.ClientSize.Height);
            using (System.Drawing.Drawing2D.GraphicsPath path = new System.Drawing.Drawing2D.GraphicsPath())
            {
                float fontSize = Math.Min(label.Width, label.Height) * 0.75f;
                path.AddString(text, new FontFamily("arial"), 0, fontSize, Point.Empty, StringFormat.GenericDefault);
                using (Pen pen = new Pen(Color.Red, 1))
                {
                    using (System.Drawing.Drawing2D.Matrix matrix = new System.Drawing.Drawing2D.Matrix())
                    {
                        matrix.Translate((label.Width - fontSize) / 2, (label.Height - fontSize) / 2);
                        // Widen with a 1-pixel pen turns the filled glyphs into a thin outline
                        // band, and the matrix moves that band toward the center of the label.
                        path.Widen(pen, matrix, 1f);
                    }
                }
                label.Region = new Region(path);
            }
            label.Visible = true;
        }
        /// <summary>
        /// Runs the same three steps for the LPR column that OnShown runs for the main column:
        /// recreate the manager, fill the list, load the region.
        /// </summary>
        private void Init_LPRSettings()
        {
            CheckPolygon_LPR();
            CheckMaxROICount(_LPR_IVS_Info, tlpROI1, lstROI1);
            UpdateROIParameters_LPR();
        }
        /// <summary>
        /// Swallows a double-click on the title bar or border by setting the message result without
        /// calling the base class, so that gesture does nothing.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            const int WM_NCLBUTTONDBLCLK = 0x00A3;
            if (m.Msg == WM_NCLBUTTONDBLCLK) m.Result = System.IntPtr.Zero;
            else base.WndProc(ref m);
        }
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
        }
        /// <summary>
        /// The managers are created here, once the form is shown, rather than in the constructor.
        /// The managers scale stored points by the picture box's client size.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            CheckPolygon();
            CheckMaxROICount(_curIVSInfo, tlpROI, lstROI);
            UpdateROIParameters();

            Init_LPRSettings();
            // Runs last so the overlay labels and name display use the managers that were just
            // created.
            UpdateShowIndexMode();
        }

        /// <summary>
        /// DetectionZone, Abandon and Removal are mapped even though their radio buttons are
        /// hidden, so they can still be reached through the combo box.
        /// </summary>
        private void InitPageMap()
        {
            _pageMap = new Dictionary<TabPage, IVSTypes>();
            _pageMap.Add(tpDetectionZone, IVSTypes.DetectionZone);
            _pageMap.Add(tpAbandon, IVSTypes.Abandon);
            _pageMap.Add(tpRemoval, IVSTypes.Removal);
            _pageMap.Add(tpPeopleCounting, IVSTypes.PeopleCounting);
            _pageMap.Add(tpFighting, IVSTypes.Fighting);
            _pageMap.Add(tpFall, IVSTypes.Fall);
            _pageMap.Add(tpLoitering, IVSTypes.Loitering);
            _pageMap.Add(tpOccupied, IVSTypes.Occupied);
            _pageMap.Add(tpFlame, IVSTypes.Flame);
        }
        /// <summary>
        /// Index 0 is the "None" entry added by InitSupportDetections. Only the first element of
        /// currentDetections drives the selection. When the exact name is not found,
        /// FindStringExact returns -1, which clears the selection, and the combo handler then
        /// ignores it.
        /// </summary>
        private void InitCurrentDetections()
        {
            if (_curDetections == null) _curDetections = new CIVSCurrentDetections(0);

            chkTamperingEnabled.Checked = _curDetections.cameraTamperingEnabled;
            if (_curDetections.currentDetections.Count <= 0)
            {
                cboCurrentDetection.SelectedIndex = 0;
                return;
            }
            // LPR is not a combo entry when Occupied is supported, so a stored LPR maps to the
            // Occupied entry. Otherwise it maps to the LPR entry when one exists, and to None as a
            // last resort.
            if (_curDetections.currentDetections[0] == IVSTypes.LPR)
            {
                if (definations.ContainsKey(IVSTypes.Occupied)) cboCurrentDetection.SelectedIndex = cboCurrentDetection.FindStringExact(IVSTypes.Occupied.ToString());
                else if (definations.ContainsKey(IVSTypes.LPR)) cboCurrentDetection.SelectedIndex = cboCurrentDetection.FindStringExact(IVSTypes.LPR.ToString());
                else cboCurrentDetection.SelectedIndex = 0;
                return;
            }
            cboCurrentDetection.SelectedIndex = cboCurrentDetection.FindStringExact(_curDetections.currentDetections[0].ToString());
        }
        /// <summary>
        /// Fills the combo box with "None" followed by each supported type name, in the enumeration
        /// order of the definitions keys. Tampering is left out because it has its own group box.
        /// </summary>
        private void InitSupportDetections()
        {
            cboCurrentDetection.Items.Clear();
            cboCurrentDetection.Items.Add("None");
            foreach (IVSTypes t in definations.Keys)
            {
                switch (t)
                {
                    case IVSTypes.Tampering:
                        continue;
                    // LPR turns on the right-hand LPR column either way. It is listed as a
                    // detection only when Occupied is not supported.
                    case IVSTypes.LPR:
                        _enableLPRSettings = true;
                        if (definations.ContainsKey(IVSTypes.Occupied))
                        {
                            continue;
                        }
                        break;
                }
                cboCurrentDetection.Items.Add(t.ToString());
            }
        }
        private void InitIVSInfo()
        {
            // These three buttons stay hidden in every case. Their types remain reachable through
            // the combo box, which checks the button in code.
            rbDetectionZone.Visible = false;
            rbAbandon.Visible = false;
            rbRemoval.Visible = false;

            if (definations.ContainsKey(IVSTypes.Tampering))
            {
                gbCameraTampering.Visible = true;
                // Row 5 of tlpMain holds the tampering group box. A height of 0 collapses the row
                // when tampering is not supported.
                tlpMain.RowStyles[5].Height = 64;
            }
            else
            {
                gbCameraTampering.Visible = false;
                tlpMain.RowStyles[5].Height = 0;
            }

            // Depends on InitSupportDetections having set _enableLPRSettings first. The LPR info
            // has no button or page.
            if (_enableLPRSettings) _LPR_IVS_Info = new CIVSInfo(IVSTypes.LPR, null, null, definations[IVSTypes.LPR]);

            _IVSInfo = new Dictionary<IVSTypes, CIVSInfo>();
            if (definations.ContainsKey(IVSTypes.DetectionZone)) _IVSInfo.Add(IVSTypes.DetectionZone, new CIVSInfo(IVSTypes.DetectionZone, rbDetectionZone, tpDetectionZone, definations[IVSTypes.DetectionZone]));
            if (definations.ContainsKey(IVSTypes.Abandon)) _IVSInfo.Add(IVSTypes.Abandon, new CIVSInfo(IVSTypes.Abandon, rbAbandon, tpAbandon, definations[IVSTypes.Abandon]));
            if (definations.ContainsKey(IVSTypes.Removal)) _IVSInfo.Add(IVSTypes.Removal, new CIVSInfo(IVSTypes.Removal, rbRemoval, tpRemoval, definations[IVSTypes.Removal]));
            if (definations.ContainsKey(IVSTypes.PeopleCounting)) _IVSInfo.Add(IVSTypes.PeopleCounting, new CIVSInfo(IVSTypes.PeopleCounting, rbPeopleCounting, tpPeopleCounting, definations[IVSTypes.PeopleCounting]));
            if (definations.ContainsKey(IVSTypes.Fighting)) _IVSInfo.Add(IVSTypes.Fighting, new CIVSInfo(IVSTypes.Fighting, rbFighting, tpFighting, definations[IVSTypes.Fighting]));
            if (definations.ContainsKey(IVSTypes.Fall)) _IVSInfo.Add(IVSTypes.Fall, new CIVSInfo(IVSTypes.Fall, rbFall, tpFall, definations[IVSTypes.Fall]));
            if (definations.ContainsKey(IVSTypes.Loitering)) _IVSInfo.Add(IVSTypes.Loitering, new CIVSInfo(IVSTypes.Loitering, rbLoitering, tpLoitering, definations[IVSTypes.Loitering]));
            if (definations.ContainsKey(IVSTypes.Occupied)) _IVSInfo.Add(IVSTypes.Occupied, new CIVSInfo(IVSTypes.Occupied, rbOccupied, tpOccupied, definations[IVSTypes.Occupied]));
            if (definations.ContainsKey(IVSTypes.Tampering)) _IVSInfo.Add(IVSTypes.Tampering, new CIVSInfo(IVSTypes.Tampering, null, null, definations[IVSTypes.Tampering]));
            if (definations.ContainsKey(IVSTypes.Flame)) _IVSInfo.Add(IVSTypes.Flame, new CIVSInfo(IVSTypes.Flame, rbFlame, tpFlame, definations[IVSTypes.Flame]));

            // Subscribes each type's radio button and then checks the first one found in _IVSInfo
            // that has a button. Checking it runs rbMainItems_CheckChanged, which selects the
            // matching tab. That first button may be one of the hidden ones.
            RadioButton firstItem = null;
            foreach (var c in _IVSInfo.Values)
            {
                if (c.button == null) continue;
                c.button.CheckedChanged += rbMainItems_CheckChanged;
                if (firstItem != null) continue;
                if (!definations.ContainsKey(c.IVSType)) continue;
                firstItem = c.button;
            }
            if (firstItem == null) return;
            firstItem.Checked = true;
        }
        /// <summary>
        /// Ignores the event for the button being unchecked, so each switch selects a tab only
        /// once. It looks up the page by button and selects it, which raises tabMainItems_Selected.
        /// </summary>
        private void rbMainItems_CheckChanged(object sender, EventArgs e)
        {
            if (_IVSInfo == null) return;
            RadioButton rb = (RadioButton)sender;
            if (!rb.Checked) return;
            foreach (var c in _IVSInfo.Values)
            {
                if (!rb.Equals(c.button)) continue;
                tabMainItems.SelectedTab = c.page;
                break;
            }
        }
        /// <summary>
        /// Any tab switch releases every manager, builds the one for the new type and reloads the
        /// ROI list and controls.
        /// </summary>
        private void tabMainItems_Selected(object sender, TabControlEventArgs e)
        {
            CheckPolygon();

            CheckMaxROICount(_curIVSInfo, tlpROI, lstROI);
            UpdateROIParameters();
        }
        /// <summary>
        /// A type with no ROI hides its list column. The list is rebuilt only when its item count
        /// differs from ROIMax. When the count is unchanged, for example between two types that
        /// both allow four regions, the old item texts and selection are kept.
        /// </summary>
        private void CheckMaxROICount(CIVSInfo ivsInfo, TableLayoutPanel tlp, ListBox lst)
        {
            if (ivsInfo == null) return;
            if (ivsInfo.ROIMax <= 0)
            {
                tlp.Visible = false;
                lst.Items.Clear();
                return;
            }
            if (lst.Items.Count != ivsInfo.ROIMax)
            {
                lst.Items.Clear();
                int i = 0;
                while (i < ivsInfo.ROIMax)
                {
                    lst.Items.Add(ivsInfo.GetRegionDisplayText(i++));
                }
                // Selecting item 0 raises SelectedIndexChanged, which activates that shape and
                // loads its parameters.
                lst.SelectedIndex = 0;
            }
            tlp.Visible = true;
            CheckActivatePolygon(ivsInfo, lst);
        }
        /// <summary>
        /// Rebuilds the LPR polygon manager on picView1. The callback mirrors a polygon the user
        /// activates on the picture into lstROI1 and ignores out-of-range indexes.
        /// </summary>
        private void CheckPolygon_LPR()
        {
            if (_LPR_IVS_Info == null) return;
            _LPR_IVS_Info.ReleasePolygonMgr();
            _LPR_IVS_Info.CreatePolygonMgr(picView1, delegate(object sender, EventArgs e)
            {
                CPolygonMgr mgr = (CPolygonMgr)sender;
                if (mgr.ActivateIndex < 0) return;
                if (mgr.ActivateIndex >= lstROI1.Items.Count) return;

                lstROI1.SelectedIndex = mgr.ActivateIndex;
            });
        }
        /// <summary>
        /// Only one type's shapes exist on picView at a time, so every info's managers are released
        /// first. Removal and PeopleCounting are edited as rectangles and every other type as
        /// polygons. The callback keeps lstROI in step with the shape the user selects.
        /// </summary>
        private void CheckPolygon()
        {
            foreach (var info in _IVSInfo.Values)
            {
                info.ReleasePolygonMgr();
                info.ReleaseRectMgr();
            }

            if (_curIVSInfo == null) return;
            switch (_curIVSInfo.IVSType)
            {
                case IVSTypes.Removal:
                case IVSTypes.PeopleCounting:
                    _curIVSInfo.CreateRectMgr(picView, delegate(object sender, EventArgs e)
                    {
                        CRectMgr mgr = sender as CRectMgr;
                        if (mgr.SelectedIndex < 0) return;
                        if (mgr.SelectedIndex >= lstROI.Items.Count) return;

                        lstROI.SelectedIndex = mgr.SelectedIndex;
                    });
                    break;
                default:
                    _curIVSInfo.CreatePolygonMgr(picView, delegate(object sender, EventArgs e)
                    {
                        CPolygonMgr mgr = (CPolygonMgr)sender;
                        if (mgr.ActivateIndex < 0) return;
                        if (mgr.ActivateIndex >= lstROI.Items.Count) return;

                        lstROI.SelectedIndex = mgr.ActivateIndex;
                    });
                    break;
            }
        }
        /// <summary>
        /// Pushes the list selection into the manager, loads that region's controls and redraws the
        /// index overlay. The LPR handler below does the same for the right-hand column.
        /// </summary>
        private void lstROI_SelectedIndexChanged(object sender, EventArgs e)
        {
            CheckActivatePolygon(_curIVSInfo, lstROI);
            UpdateROIParameters();
            UpdateIndexLabel(_lblIndex, lstROI.SelectedIndex);
        }
        private void lstROI1_SelectedIndexChanged(object sender, EventArgs e)
        {
            CheckActivatePolygon(_LPR_IVS_Info, lstROI1);
            UpdateROIParameters_LPR();
            UpdateIndexLabel(_lblIndex1, lstROI1.SelectedIndex);
        }
        /// <summary>
        /// The type switch must match the one in CheckPolygon, because only the manager created
        /// there is non-null. A selection of -1 is passed through unchanged.
        /// </summary>
        private void CheckActivatePolygon(CIVSInfo ivsInfo, ListBox lst)
        {
            if (ivsInfo == null) return;
            switch (ivsInfo.IVSType)
            {
                case IVSTypes.Removal:
                case IVSTypes.PeopleCounting:
                    if (ivsInfo.rectMgr == null) return;
                    ivsInfo.rectMgr.SelectedIndex = lst.SelectedIndex;
                    break;
                default:
                    if (ivsInfo.mgr == null) return;
                    ivsInfo.mgr.ActivateIndex = lst.SelectedIndex;
                    break;
            }
        }
        /// <summary>
        /// Loads the selected LPR region's enabled flag and name. The name controls are shown only
        /// for regions that support names.
        /// </summary>
        private void UpdateROIParameters_LPR()
        {
            if (_LPR_IVS_Info == null) return;
            if (lstROI1.SelectedIndex < 0) return;
            if (lstROI1.SelectedIndex >= _LPR_IVS_Info.ivsSet.Regions.Count) return;

            CIVSRegion region = _LPR_IVS_Info.ivsSet.Regions[lstROI1.SelectedIndex];
            chkLPRROIEnabled.Checked = region.enabled;
            SetControlVisible(region.hasNameSettings, new Control[] { lblLPRROIName, txtLPRROIName });
            txtLPRROIName.Text = region.name;
        }
        /// <summary>
        /// Fighting settings are stored for the whole set rather than per region, so they load
        /// before the list index is checked. Assigning Value to a scroll bar raises ValueChanged,
        /// which only updates labels, and not Scroll, so loading never marks settings changed.
        /// Assigning Value outside a bar's Minimum to Maximum range throws, so stored values must
        /// fit the designer ranges, for example 1 to 5 for Removal sensitivity.
        /// </summary>
        private void UpdateROIParameters()
        {
            if (_curIVSInfo == null) return;
            switch (_curIVSInfo.IVSType)
            {
                case IVSTypes.Fighting:
                    UpdateFightParameters();
                    return;
            }
            if (lstROI.SelectedIndex < 0) return;
            if (lstROI.SelectedIndex >= _curIVSInfo.ivsSet.Regions.Count) return;

            CIVSRegion region = _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex];
            switch (_curIVSInfo.IVSType)
            {
                case IVSTypes.DetectionZone:
                    // Setting Checked raises CheckedChanged. SetROIEnabled then sees the value
                    // already stored and returns without setting changed.
                    chkDetectZoneROIEnabled.Checked = region.enabled;
                    break;
                case IVSTypes.Abandon:
                    chkAbandonROIEnabled.Checked = region.enabled;
                    break;
                case IVSTypes.Removal:
                    hsbRemovalSensitivity.Value = region.sensitivity;
                    hsbRemovalSensitivity.Enabled = true;
                    chkRemovalROIEnabled.Checked = region.enabled;
                    break;
                case IVSTypes.LPR:
                    chkLPRROIEnabled.Checked = region.enabled;
                    SetControlVisible(region.hasNameSettings, new Control[] { lblLPRROIName, txtLPRROIName });
                    txtLPRROIName.Text = region.name;
                    break;
                case IVSTypes.PeopleCounting:
                    // parallel_num is stored once for the whole PeopleCounting set, so every
                    // region shows the same value.
                    hsbParallNum.Value = _curIVSInfo.ivsSet.parallel_num;
                    chkPeopleCountingEnabled.Checked = region.enabled;
                    break;
                case IVSTypes.Fall:
                    hsbFallSensitivity.Value = region.sensitivity;
                    chkFallEnabled.Checked = region.enabled;
                    break;
                case IVSTypes.Loitering:
                    hsbLoiteringSensitivity.Value = region.sensitivity;
                    // NumericUpDown throws if the stored seconds fall outside 0 to 900.
                    nudLoiteringSeconds.Value = region.seconds;
                    chkLoiteringEnabled.Checked = region.enabled;
                    break;
                case IVSTypes.Occupied:
                    hsbOccupiedThreshold.Value = region.sensitivity;
                    hsbOccupiedThreshold.Enabled = true;
                    chkOccupiedEnabled.Checked = region.enabled;
                    // Shows the last cached value first. The event raised at the end of this case
                    // lets the host fetch a fresh one, which it delivers through
                    // UpdateCurrentValue.
                    lblOccupiedCurrentValue.Text = string.Format("({0})", region.currentValue);

                    hsbOccupiedFilter.Value = region.filter;
                    SetControlVisible(region.hasNameSettings, new Control[] { lblOccupiedROIName, txtOccupiedROIName });
                    txtOccupiedROIName.Text = region.name;
                    // The five algorithm bars and their labels are shown together, only when the
                    // region has algorithm parameters.
                    SetControlVisible(region.hasAlgorithmParameters, new Control[] { lblOccupiedComplex, lblOccupiedComplexValue, hsbOccupiedComplex, lblOccupiedCarFront, lblOccupiedCarFrontValue, hsbOccupiedCarFront, lblOccupiedLicensePlate, lblOccupiedLicensePlateValue, hsbOccupiedLicensePlate, lblOccupiedWheel, lblOccupiedWheelValue, hsbOccupiedWheel, lblOccupiedBackground, lblOccupiedBackgroundValue, hsbOccupiedBackground });
                    hsbOccupiedComplex.Value = region.complex;
                    hsbOccupiedCarFront.Value = region.car_front;
                    hsbOccupiedLicensePlate.Value = region.licenseplate;
                    hsbOccupiedWheel.Value = region.wheel;
                    hsbOccupiedBackground.Value = region.background;
                    SetControlVisible(region.hasOccupiedNum, new Control[] { lblOccupiedNum, lblOccupiedNumValue, hsbOccupiedNum });
                    hsbOccupiedNum.Value = region.occupied_num;

                    if (RequiringOccupiedCurrentValue != null) RequiringOccupiedCurrentValue(this, new EventArgs());
                    break;
                case IVSTypes.Flame:
                    chkFlameFireEnabled.Checked = region.fire_enable;
                    chkFlameSmokeEnabled.Checked = region.smoke_enable;

                    // The combo items are boxed FlameRules values, so assigning the region's enum
                    // value selects the matching item by equality.
                    cboFlameFireRule.SelectedItem = region.fireRule;
                    cboFlameSmokeRule.SelectedItem = region.smokeRule;

                    hsbFlameDNNSensitivity.Value = region.DNNSenseVal;
                    hsbFlameDWTSensitivity.Value = region.DWTSenseVal;
                    break;
            }
        }
        private void UpdateFightParameters()
        {
            nudAlarmInterval.Value = _curIVSInfo.ivsSet.fightingAlarmInterval;
            nudHumanHeight.Value = _curIVSInfo.ivsSet.fightingHumanHeight;
            hsbFightingSensitivity.Value = _curIVSInfo.ivsSet.fightingSensitivity;
        }
        /// <summary>
        /// Index 0 ("None") disables the main editing column and empties the detection list. It
        /// sets the changed flag only when the list had entries.
        /// </summary>
        private void cboCurrentDetection_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cboCurrentDetection.SelectedIndex < 0) return;

            if (cboCurrentDetection.SelectedIndex == 0)
            {
                pnlMainItems.Enabled = lstROI.Enabled = btnClearPoints.Enabled = picView.Enabled = tabMainItems.Enabled = false;
                if (_curDetections.currentDetections.Count <= 0) return;
                _curDetections.currentDetections.Clear();
                _curDetectionsChanged = true;
            }
            else
            {
                // The item text is an IVSTypes name as added in InitSupportDetections, so
                // Enum.Parse turns it back into the type.
                IVSTypes ivsType = (IVSTypes)Enum.Parse(typeof(IVSTypes), cboCurrentDetection.SelectedItem.ToString());
                // Choosing LPR disables the main column, because LPR regions are edited only in
                // the right-hand column.
                pnlMainItems.Enabled = lstROI.Enabled = btnClearPoints.Enabled = picView.Enabled = tabMainItems.Enabled = (ivsType != IVSTypes.LPR);

                // At most one detection is kept. The changed flag is set only when the first entry
                // actually differs, so re-selecting the same type does nothing.
                if (_curDetections.currentDetections.Count <= 0 || _curDetections.currentDetections[0] != ivsType)
                {
                    _curDetections.currentDetections.Clear();
                    _curDetections.currentDetections.Add(ivsType);
                    _curDetectionsChanged = true;
                }
                if (ivsType == IVSTypes.LPR) return;
                if (!_IVSInfo.ContainsKey(ivsType)) return;
                if (_IVSInfo[ivsType].button == null) return;
                // Checking the type's radio button raises rbMainItems_CheckChanged, which selects
                // the tab, even when the button is hidden.
                _IVSInfo[ivsType].button.Checked = true;
                UpdateShowIndexMode();
            }
        }
        /// <summary>
        /// Empties the selected region's point list, redraws the shapes and marks the type changed.
        /// The list index is used directly as the region index.
        /// </summary>
        void ClearPoints(CIVSInfo ivsInfo, ListBox lst)
        {
            if (ivsInfo == null) return;
            if (lst.SelectedIndex < 0) return;
            ivsInfo.ivsSet.Regions[lst.SelectedIndex].Points.Clear();
            ivsInfo.UpdateMgr();
            ivsInfo.changed = true;
        }
        private void btnClearPoints1_Click(object sender, EventArgs e)
        {
            ClearPoints(_LPR_IVS_Info, lstROI1);
        }
        private void btnClearPoints_Click(object sender, EventArgs e)
        {
            ClearPoints(_curIVSInfo, lstROI);
        }
        /// <summary>
        /// The equality check keeps programmatic Checked assignments from UpdateROIParameters_LPR
        /// from marking the settings changed.
        /// </summary>
        private void SetROIEnabled_LPR(bool value)
        {
            if (_LPR_IVS_Info == null) return;
            if (lstROI1.SelectedIndex >= _LPR_IVS_Info.ivsSet.Regions.Count) return;
            if (_LPR_IVS_Info.ivsSet.Regions[lstROI1.SelectedIndex].enabled == value) return;

            _LPR_IVS_Info.ivsSet.Regions[lstROI1.SelectedIndex].enabled = value;
            _LPR_IVS_Info.UpdateMgr();
            _LPR_IVS_Info.changed = true;
        }
        /// <summary>
        /// Each tab's checkbox passes its own type. The handler only writes when that type is the
        /// current one, so a checkbox on a hidden page cannot change another type's region.
        /// </summary>
        private void SetROIEnabled(IVSTypes ivsType, bool value)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != ivsType) return;
            if (lstROI.SelectedIndex >= _curIVSInfo.ivsSet.Regions.Count) return;
            if (_curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex].enabled == value) return;

            _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex].enabled = value;
            _curIVSInfo.UpdateMgr();
            _curIVSInfo.changed = true;
        }
        /// <summary>
        /// Applies the same Visible value to every control given.
        /// </summary>
        private void SetControlVisible(bool visible, params Control[] controls)
        {
            foreach (Control control in controls) control.Visible = visible;
        }
        #region DetectionZone
        private void chkDetectZoneROIEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled(IVSTypes.DetectionZone, chkDetectZoneROIEnabled.Checked);
        }
        #endregion
        #region Abandon
        private void chkAbandonROIEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled(IVSTypes.Abandon, chkAbandonROIEnabled.Checked);
        }
        #endregion
        #region Removal
        /// <summary>
        /// Scroll fires only for user interaction, so the sensitivity reaches the region only when
        /// the user moves the bar, never when UpdateROIParameters sets it. For example, dragging to
        /// 4 stores 4 in the selected region.
        /// </summary>
        private void hsbRemovalSensitivity_Scroll(object sender, ScrollEventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Removal) return;

            _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex].sensitivity = (byte)e.NewValue;
            _curIVSInfo.changed = true;
        }
        private void hsbRemovalSensitivity_ValueChanged(object sender, EventArgs e)
        {
            lblRemovalSensitivityValue.Text = string.Format("({0})", hsbRemovalSensitivity.Value);
        }
        private void chkRemovalROIEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled(IVSTypes.Removal, chkRemovalROIEnabled.Checked);
        }
        #endregion
        #region LPR
        private void chkLPRROIEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled_LPR(chkLPRROIEnabled.Checked);
        }
        #endregion
        #region Occupied
        /// <summary>
        /// Writes the typed name into the selected Occupied region, then returns focus and caret to
        /// the text box.
        /// </summary>
        private void txtOccupiedROIName_TextChanged(object sender, EventArgs e)
        {
            UpdateROIName(_curIVSInfo, lstROI, txtOccupiedROIName);
            Refocus(txtOccupiedROIName);
        }
        /// <summary>
        /// Stores newValue only if it differs and reports whether it did. The scroll handler uses
        /// the result to skip marking changed when nothing moved.
        /// </summary>
        bool CheckAndSetOccupiedParameter(ref byte value, byte newValue)
        {
            if (value == newValue) return false;
            value = newValue;
            return true;
        }
        /// <summary>
        /// Shared by all eight Occupied bars, which are told apart by sender. The algorithm bars
        /// write only when the region has name settings, and the occupied count only when the
        /// region has one. Any stored change marks the type changed.
        /// </summary>
        private void hsbOccupiedParameters_Scroll(object sender, ScrollEventArgs e)
        {
            if (!this.Visible) return;
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Occupied) return;

            CIVSRegion region = _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex];
            if (sender.Equals(hsbOccupiedThreshold))
            {
                if (!CheckAndSetOccupiedParameter(ref region.sensitivity, (byte)e.NewValue)) return;
            }
            else if (sender.Equals(hsbOccupiedFilter))
            {
                if (!CheckAndSetOccupiedParameter(ref region.filter, (byte)e.NewValue)) return;
            }
            else if (sender.Equals(hsbOccupiedComplex))
            {
                if (!region.hasNameSettings) return;
                if (!CheckAndSetOccupiedParameter(ref region.complex, (byte)e.NewValue)) return;
            }
            else if (sender.Equals(hsbOccupiedCarFront))
            {
                if (!region.hasNameSettings) return;
                if (!CheckAndSetOccupiedParameter(ref region.car_front, (byte)e.NewValue)) return;
            }
            else if (sender.Equals(hsbOccupiedLicensePlate))
            {
                if (!region.hasNameSettings) return;
                if (!CheckAndSetOccupiedParameter(ref region.licenseplate, (byte)e.NewValue)) return;
            }
            else if (sender.Equals(hsbOccupiedWheel))
            {
                if (!region.hasNameSettings) return;
                if (!CheckAndSetOccupiedParameter(ref region.wheel, (byte)e.NewValue)) return;
            }
            else if (sender.Equals(hsbOccupiedBackground))
            {
                if (!region.hasNameSettings) return;
                if (!CheckAndSetOccupiedParameter(ref region.background, (byte)e.NewValue)) return;
            }
            else if (sender.Equals(hsbOccupiedNum))
            {
                if (!region.hasOccupiedNum) return;
                if (!CheckAndSetOccupiedParameter(ref region.occupied_num, (byte)e.NewValue)) return;
            }
            _curIVSInfo.changed = true;
        }
        /// <summary>
        /// Shared label updater for the Occupied bars. A bar at 70 shows "(70)" in its value label.
        /// It runs for both user and programmatic changes.
        /// </summary>
        private void hsbOccupiedParameters_ValueChanged(object sender, EventArgs e)
        {
            string text = string.Format("({0})", ((ScrollBar)sender).Value);
            if (sender.Equals(hsbOccupiedThreshold)) lblOccupiedThresholdValue.Text = text;
            else if (sender.Equals(hsbOccupiedFilter)) lblOccupiedFilterValue.Text = text;
            else if (sender.Equals(hsbOccupiedComplex)) lblOccupiedComplexValue.Text = text;
            else if (sender.Equals(hsbOccupiedCarFront)) lblOccupiedCarFrontValue.Text = text;
            else if (sender.Equals(hsbOccupiedLicensePlate)) lblOccupiedLicensePlateValue.Text = text;
            else if (sender.Equals(hsbOccupiedWheel)) lblOccupiedWheelValue.Text = text;
            else if (sender.Equals(hsbOccupiedBackground)) lblOccupiedBackgroundValue.Text = text;
            else if (sender.Equals(hsbOccupiedNum)) lblOccupiedNumValue.Text = text;
        }
        private void chkOccupiedEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled(IVSTypes.Occupied, chkOccupiedEnabled.Checked);
        }
        #endregion
        #region Current Value
        /// <summary>
        /// Called by the host, typically after RequiringOccupiedCurrentValue, with one value per
        /// region. Only the selected region is taken, and only when the value's type matches the
        /// current tab and the index fits both lists. The value is cached in the region, and the
        /// label shows it for Occupied.
        /// </summary>
        public void UpdateCurrentValue(CCurrentValue cv)
        {
            if (lstROI.SelectedIndex < 0) return;
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != cv.ivsType) return;
            if (lstROI.SelectedIndex >= cv.current_value.Count) return;
            if (lstROI.SelectedIndex >= _curIVSInfo.ivsSet.Regions.Count) return;

            byte currentValue = cv.current_value[lstROI.SelectedIndex];
            _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex].currentValue = currentValue;
            switch (cv.ivsType)
            {
                case IVSTypes.Occupied:
                    lblOccupiedCurrentValue.Text = string.Format("({0})", currentValue);
                    break;
            }
        }
        #endregion
        #region CameraTampering
        /// <summary>
        /// The checkbox feeds two separate places: the tampering flag in CurrentDetections, which
        /// sets CurDetectionsChanged, and the enabled flag of the Tampering settings, which sets
        /// that type's changed flag. Each is written only when it differs.
        /// </summary>
        private void chkTamperingEnabled_CheckedChanged(object sender, EventArgs e)
        {
            if (chkTamperingEnabled.Checked != _curDetections.cameraTamperingEnabled)
            {
                _curDetections.cameraTamperingEnabled = chkTamperingEnabled.Checked;
                _curDetectionsChanged = true;
            }
            if (!_IVSInfo.ContainsKey(IVSTypes.Tampering)) return;
            if (_IVSInfo[IVSTypes.Tampering].ivsSet.enabled == chkTamperingEnabled.Checked) return;
            _IVSInfo[IVSTypes.Tampering].ivsSet.enabled = chkTamperingEnabled.Checked;
            _IVSInfo[IVSTypes.Tampering].changed = true;
        }
        /// <summary>
        /// Only user scrolling reaches here, so sensitivity values loaded through CloneIVSSettings
        /// are not written back.
        /// </summary>
        private void hsbCameraTamperingSensitivity_Scroll(object sender, ScrollEventArgs e)
        {
            if (!_IVSInfo.ContainsKey(IVSTypes.Tampering)) return;
            _IVSInfo[IVSTypes.Tampering].ivsSet.cameraTamperingSensitivity = (byte)e.NewValue;
            _IVSInfo[IVSTypes.Tampering].changed = true;
        }
        private void hsbCameraTamperingSensitivity_ValueChanged(object sender, EventArgs e)
        {
            lblCameraTamperingSensitivityValue.Text = string.Format("({0})", hsbCameraTamperingSensitivity.Value);
        }
        #endregion
        #region People_Counting
        /// <summary>
        /// Stores the set-wide parallel_num, which all PeopleCounting regions share.
        /// </summary>
        private void hsbParallNum_Scroll(object sender, ScrollEventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.PeopleCounting) return;

            _curIVSInfo.ivsSet.parallel_num = (byte)e.NewValue;
            _curIVSInfo.changed = true;
        }
        private void hsbParallNum_ValueChanged(object sender, EventArgs e)
        {
            lblParallelNumValue.Text = string.Format("({0})", hsbParallNum.Value);
        }
        private void chkPeopleCountingEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled(IVSTypes.PeopleCounting, chkPeopleCountingEnabled.Checked);
        }
        #endregion
        #region Fighting
        /// <summary>
        /// Fighting values live on the settings set and not on a region, so no list index is
        /// involved.
        /// </summary>
        private void hsbFightingSensitivity_Scroll(object sender, ScrollEventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Fighting) return;

            _curIVSInfo.ivsSet.fightingSensitivity = (byte)e.NewValue;
            _curIVSInfo.changed = true;
        }
        private void hsbFightingSensitivity_ValueChanged(object sender, EventArgs e)
        {
            lblFightingSensitivityValue.Text = string.Format("({0})", hsbFightingSensitivity.Value);
        }
        /// <summary>
        /// NumericUpDown.ValueChanged also fires for programmatic assignments. Unlike the scroll
        /// bars, loading a value in UpdateFightParameters that differs from the control's current
        /// one also sets changed. The range of 1 to 600 fits the ushort cast.
        /// </summary>
        private void nudAlarmInterval_ValueChanged(object sender, EventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Fighting) return;

            _curIVSInfo.ivsSet.fightingAlarmInterval = (ushort)nudAlarmInterval.Value;
            _curIVSInfo.changed = true;
        }
        /// <summary>
        /// The range of 0 to 120 fits the byte cast. Like the interval handler, this also runs when
        /// UpdateFightParameters assigns a different value.
        /// </summary>
        private void nudHumanHeight_ValueChanged(object sender, EventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Fighting) return;

            _curIVSInfo.ivsSet.fightingHumanHeight = (byte)nudHumanHeight.Value;
            _curIVSInfo.changed = true;
        }
        #endregion
        #region Fall
        /// <summary>
        /// Fall sensitivity is stored per region, indexed by the lstROI selection.
        /// </summary>
        private void hsbFallSensitivity_Scroll(object sender, ScrollEventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Fall) return;

            _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex].sensitivity = (byte)e.NewValue;
            _curIVSInfo.changed = true;
        }
        private void hsbFallSensitivity_ValueChanged(object sender, EventArgs e)
        {
            lblFallSensitivityValue.Text = string.Format("({0})", hsbFallSensitivity.Value);
        }
        private void chkFallEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled(IVSTypes.Fall, chkFallEnabled.Checked);
        }
        #endregion
        #region Loitering
        private void hsbLoiteringSensitivity_Scroll(object sender, ScrollEventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Loitering) return;

            _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex].sensitivity = (byte)e.NewValue;
            _curIVSInfo.changed = true;
        }
        private void hsbLoiteringSensitivity_ValueChanged(object sender, EventArgs e)
        {
            lblLoiteringSensitivityValue.Text = string.Format("({0})", hsbLoiteringSensitivity.Value);
        }
        /// <summary>
        /// Stores the per-region seconds. This also fires for programmatic assignments from
        /// UpdateROIParameters.
        /// </summary>
        private void nudLoiteringSeconds_ValueChanged(object sender, EventArgs e)
        {
            if (_curIVSInfo == null) return;
            if (_curIVSInfo.IVSType != IVSTypes.Loitering) return;

            _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex].seconds = (int)nudLoiteringSeconds.Value;
            _curIVSInfo.changed = true;
        }
        private void chkLoiteringEnabled_CheckedChanged(object sender, EventArgs e)
        {
            SetROIEnabled(IVSTypes.Loitering, chkLoiteringEnabled.Checked);
        }
        #endregion

        /// <summary>
        /// Pins the window height at 720 pixels, the designer's maximum, whatever resize is
        /// attempted.
        /// </summary>
        private void frmIVSSetup_Resize(object sender, EventArgs e)
        {
            this.Height = 720;
        }
        private void txtLPRROIName_TextChanged(object sender, EventArgs e)
        {
            UpdateROIName(_LPR_IVS_Info, lstROI1, txtLPRROIName);
            Refocus(txtLPRROIName);
        }
        /// <summary>
        /// Returns while the form is hidden, so text set during setup writes nothing, and returns
        /// for regions without name settings or when the name is unchanged. Otherwise it stores the
        /// name, refreshes the list entry and the name drawn on the shape, and marks the type
        /// changed.
        /// </summary>
        private void UpdateROIName(CIVSInfo ivsInfo, ListBox lst, TextBox textBox)
        {
            if (!this.Visible) return;
            if (ivsInfo == null) return;
            int i = lst.SelectedIndex;
            CIVSRegion region = ivsInfo.ivsSet.Regions[i];
            if (!region.hasNameSettings) return;
            if (textBox.Text == region.name) return;
            region.name = textBox.Text;
            lst.Items[i] = ivsInfo.GetRegionDisplayText(i);
            ivsInfo.UpdateRegionName(i);
            ivsInfo.changed = true;
        }
        /// <summary>
        /// Raises ApplySettings so the host can push the current settings without closing the
        /// dialog. OK and Cancel close through their DialogResult.
        /// </summary>
        private void btnApply_Click(object sender, EventArgs e)
        {
            if (ApplySettings != null) ApplySettings(this, EventArgs.Empty);
        }
        /// <summary>
        /// Focuses the picture box and reruns the selection handler. Clicking the entry that is
        /// already selected raises no SelectedIndexChanged, but its shape is still reactivated.
        /// </summary>
        private void lstROI_MouseClick(object sender, MouseEventArgs e)
        {
            picView.Focus();
            lstROI_SelectedIndexChanged(sender, EventArgs.Empty);
        }

        private void lstROI1_MouseClick(object sender, MouseEventArgs e)
        {
            picView1.Focus();
            lstROI1_SelectedIndexChanged(sender, EventArgs.Empty);
        }
        /// <summary>
        /// Captures the caret position and selection length, focuses the box and restores both, so
        /// typing continues at the same place.
        /// </summary>
        private void Refocus(TextBox textBox)
        {
            int selectionStart = textBox.SelectionStart;
            int selectionLength = textBox.SelectionLength;
            textBox.Focus();
            textBox.SelectionStart = selectionStart;
            textBox.SelectionLength = selectionLength;
        }
        #region Flame 
        /// <summary>
        /// Shared by the fire and smoke checkboxes. It ignores setup-time events, regions of other
        /// types and unchanged values. A real change is stored, the shapes are redrawn and the type
        /// is marked changed.
        /// </summary>
        private void chkFlameOptionsEnabled_CheckedChanged(object sender, EventArgs e)
        {
            if (!this.Visible) return;
            CheckBox checkBox = sender as CheckBox;
            CIVSRegion curRegion = GetSelectedROI(IVSTypes.Flame);
            if (curRegion == null) return;

            if (checkBox.Equals(chkFlameFireEnabled))
            {
                if (curRegion.fire_enable == checkBox.Checked) return;
                curRegion.fire_enable = checkBox.Checked;
            }
            else if (checkBox.Equals(chkFlameSmokeEnabled))
            {
                if (curRegion.smoke_enable == checkBox.Checked) return;
                curRegion.smoke_enable = checkBox.Checked;
            }
            else return;

            _curIVSInfo.UpdateMgr();
            _curIVSInfo.changed = true;
        }
        /// <summary>
        /// Fills the combo box with every FlameRules value, as boxed enum items, in the order
        /// Enum.GetValues returns them.
        /// </summary>
        private void InitFlameRules(ComboBox cbo)
        {
            cbo.Items.Clear();
            foreach (FlameRules r in Enum.GetValues(typeof(FlameRules))) cbo.Items.Add(r);

            // New or unmatched regions show AND, a new region's rule, until UpdateROIParameters
            // loads the region's own rule.
            cbo.SelectedItem = FlameRules.AND;
        }
        /// <summary>
        /// Returns null unless the current tab's type matches and the list index is below the
        /// region count, so callers can skip writes for other types.
        /// </summary>
        private CIVSRegion GetSelectedROI(IVSTypes ivsType)
        {
            if (_curIVSInfo == null) return null;
            if (_curIVSInfo.IVSType != ivsType) return null;
            if (lstROI.SelectedIndex >= _curIVSInfo.ivsSet.Regions.Count) return null;
            return _curIVSInfo.ivsSet.Regions[lstROI.SelectedIndex];
        }
        /// <summary>
        /// Shared by the fire and smoke rule boxes. It writes the chosen rule into the selected
        /// Flame region only when it differs, then marks the type changed.
        /// </summary>
        private void cboFlameRules_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!this.Visible) return;
            ComboBox comboBox = sender as ComboBox;
            if (comboBox.SelectedItem == null) return;
            FlameRules rule = (FlameRules)comboBox.SelectedItem;
            CIVSRegion region = GetSelectedROI(IVSTypes.Flame);
            if (region == null) return;

            if (comboBox.Equals(cboFlameFireRule))
            {
                if (region.fireRule == rule) return;
                region.fireRule = rule;
            }
            else if (comboBox.Equals(cboFlameSmokeRule))
            {
                if (region.smokeRule == rule) return;
                region.smokeRule = rule;
            }
            else return;
            _curIVSInfo.changed = true;
        }
        private void hsbFlameSensitivity_ValueChanged(object sender, EventArgs e)
        {

        }
        /// <summary>
        /// Shared by the DNN and DWT bars. It reads the bar's Value and writes it into the matching
        /// Flame field only when it differs.
        /// </summary>
        private void hsbFlameSensitivity_Scroll(object sender, ScrollEventArgs e)
        {
            if (!this.Visible) return;
            HScrollBar hsb = sender as HScrollBar;
            byte newVal = (byte)hsb.Value;

            CIVSRegion region = GetSelectedROI(IVSTypes.Flame);
            if (region == null) return;
            if (hsb.Equals(hsbFlameDNNSensitivity))
            {
                if (region.DNNSenseVal == newVal) return;
                region.DNNSenseVal = newVal;
            }
            else if (hsb.Equals(hsbFlameDWTSensitivity))
            {
                if (region.DWTSenseVal == newVal) return;
                region.DWTSenseVal = newVal;
            }
            else return;
            _curIVSInfo.changed = true;
        }
        #endregion

        /// <summary>
        /// Updates the value label. For example, 3 shows as "(3)".
        /// </summary>
        void hsbFlameDWTSensitivity_ValueChanged(object sender, EventArgs e)
        {
            lblFlameDWTSensitivityValue.Text = string.Format("({0})", hsbFlameDWTSensitivity.Value);
        }
        void hsbFlameDNNSensitivity_ValueChanged(object sender, EventArgs e)
        {
            lblFlameDNNSensitivityValue.Text = string.Format("({0})", hsbFlameDNNSensitivity.Value);
        }

        #endregion

        #region inner class CIVSInfo

        /// <summary>
        /// The mode decides what identifies regions on the picture. With none, nothing is drawn.
        /// Current draws the selected region's number through the overlay label, and All draws each
        /// region's name on its shape.
        /// </summary>
        public enum ShowIndexModes
        {
            none,
            /// <summary>
            /// 當前選中區域
            /// </summary>
            Current,
            /// <summary>
            /// 所有區域
            /// </summary>
            All
        }
        /// <summary>
        /// Per-type state: the settings being edited, the type's definition, its optional radio
        /// button and tab page, and at most one polygon or rectangle manager plus an optional
        /// calibration rectangle. Region points are stored in a 320 by 240 reference space and
        /// scaled to the picture box's client size when drawn.
        /// </summary>
        class CIVSInfo
        {
            /// <summary>
            /// The stored coordinate space. At a 480 by 360 view the scale is 1.5, so stored (100,
            /// 50) is drawn at (150, 75). Converting back multiplies by 320/480 and truncates, so
            /// (151, 75) becomes (100, 50).
            /// </summary>
            private static readonly Size ReferenceSize = new Size(320, 240);

            #region Index

            private IVSTypes _IVSType;
            private RadioButton _button;
            private TabPage _page;
            private bool _changed;
            private CPolygonMgr _mgr = null;
            private CRectMgr _rectMgr = null;
            private CIVSDefinations _def = null;
            private CRectMgr _calibrateRectMgr = null;
            /// <summary>
            /// Remembers the region shape that was active when the calibration rectangle took the
            /// selection, so it can be reactivated afterwards.
            /// </summary>
            CPolygon _lastActivatedPolygon = null;
            CRect _lastSelectedRect = null;
            /// <summary>
            /// The form's selection callbacks are kept so the Release methods can unsubscribe them.
            /// </summary>
            private EventHandler _mgr_ActivateChanged;
            private EventHandler _rectMgr_SelectedChanged;
            private bool _showName = false;
            #endregion
            #region Property
            internal IVSTypes IVSType { get { return _IVSType; } }
            internal RadioButton button { get { return _button; } }
            internal TabPage page { get { return _page; } }
            internal bool changed { get { return _changed; } set { _changed = value; } }
            /// <summary>
            /// 設定 & 支援的 ROI 數量
            /// </summary>
            internal int ROIMax { get { return _def.max_ROI_Count; } }
            internal int PointMax { get { return _def.max_Point_Count; } }
            internal bool isPolygon { get { return _def.isPolygon; } }
            internal CPolygonMgr mgr { get { return _mgr; } }
            internal CRectMgr rectMgr { get { return _rectMgr; } }
            /// <summary>
            /// Changing this redraws both managers so names appear on, or disappear from, every
            /// shape.
            /// </summary>
            public bool showName
            {
                get { return _showName; }
                set
                {
                    _showName = value;
                    UpdatePolygonMgr();
                    UpdateRectMgr();
                }
            }
            CIVSSettings _ivsSet;
            /// <summary>
            /// Assigning new settings resets changed to false and redraws any open manager from the
            /// new regions.
            /// </summary>
            internal CIVSSettings ivsSet
            {
                get { return _ivsSet; }
                set
                {
                    _ivsSet = value;
                    _changed = false;
                    UpdatePolygonMgr();
                    UpdateRectMgr();
                }
            }
            /// <summary>
            /// Uses the settings' display text for the region when settings exist, otherwise the
            /// 1-based index, for example "3" for index 2.
            /// </summary>
            internal string GetRegionDisplayText(int regionIndex)
            {
                if (_ivsSet != null) return _ivsSet.GetRegionNameDisplayText(regionIndex);
                return (regionIndex + 1).ToString();
            }
            #endregion

            /// <summary>
            /// A null button and page are passed for LPR and Tampering. The settings are created
            /// from the definition through the ivsSet setter, while no manager exists yet.
            /// </summary>
            internal CIVSInfo(IVSTypes ivsType, RadioButton rb, TabPage tabPage, CIVSDefinations def)
            {

                _IVSType = ivsType;
                _button = rb;
                _page = tabPage;
                _def = def;

                ivsSet = new CIVSSettings(ivsType, _def);
            }
            /// <summary>
            /// Only created when the settings hold a non-empty calibration rectangle. It is a
            /// single-slot rectangle manager, drawn scaled to the view, and resizable only if the
            /// settings allow it.
            /// </summary>
            private void CreateCalibrateMgr(Control parent)
            {
                if (ivsSet.calibrate_rect.IsEmpty) return;

                _calibrateRectMgr = new CRectMgr(parent, true, 1, false, CRectMgr.Modes.Region);
                _calibrateRectMgr.AutoDeselect = true;
                _calibrateRectMgr.SelectedChanged += _calibrateRectMgr_SelectedChanged;
                _calibrateRectMgr.RectChanged += _calibrateRectMgr_RectChanged;
                CRect r = _calibrateRectMgr.SetRect(0, rect_to_view(ivsSet.calibrate_rect, parent.ClientSize));
                r.Sizeable = ivsSet.isCalibrateRectSizeEditable;
                r.Enabled = true;
            }
            /// <summary>
            /// Only slot 0 exists. The edited rectangle is scaled back to reference space before it
            /// is stored.
            /// </summary>
            void _calibrateRectMgr_RectChanged(object sender, CRectMgr.RectChangedEventArgs e)
            {
                if (e.Index != 0) return;
                _ivsSet.calibrate_rect = rect_from_view(e.Rect.Rect, _calibrateRectMgr.container.ClientSize);
                _changed = true;
            }
            /// <summary>
            /// Keeps the calibration rectangle and the region shapes from being selected at the
            /// same time. Selecting the calibration rectangle deactivates the region shape and
            /// remembers it. Deselecting it restores that shape.
            /// </summary>
            void _calibrateRectMgr_SelectedChanged(object sender, System.EventArgs e)
            {
                if (_calibrateRectMgr.SelectedItem != null)
                {
                    if (_mgr != null)
                    {
                        _lastActivatedPolygon = _mgr.ActivatedPolygon;
                        if (_lastActivatedPolygon != null) _lastActivatedPolygon.Activated = false;
                    }
                    if (_rectMgr != null)
                    {
                        _lastSelectedRect = _rectMgr.SelectedItem;
                        _rectMgr.SelectedItem = null;
                    }
                    return;
                }
                if (_lastActivatedPolygon != null) _lastActivatedPolygon.Activated = true;
                if (_rectMgr != null) _rectMgr.SelectedItem = _lastSelectedRect;
            }
            /// <summary>
            /// Unsubscribes before disposing so the disposed manager no longer calls into this
            /// info.
            /// </summary>
            private void ReleaseCalibrateMgr()
            {
                if (_calibrateRectMgr == null) return;
                _calibrateRectMgr.SelectedChanged -= _calibrateRectMgr_SelectedChanged;
                _calibrateRectMgr.RectChanged -= _calibrateRectMgr_RectChanged;
                _calibrateRectMgr.Dispose();
                _calibrateRectMgr = null;
            }

            /// <summary>
            /// Returns null and creates nothing when the type has no ROI. The manager gets one slot
            /// per ROI and is filled from the settings before the calibration rectangle is added.
            /// The extra handler deselects the calibration rectangle whenever a region rectangle
            /// gets selected.
            /// </summary>
            internal CRectMgr CreateRectMgr(Control parent, EventHandler mgr_SelectedChanged)
            {
                if (ROIMax <= 0) return null;
                _rectMgr = new CRectMgr(parent, true, ROIMax, false, CRectMgr.Modes.Region);
                _rectMgr.SelectedChanged += (_rectMgr_SelectedChanged = mgr_SelectedChanged);
                _rectMgr.RectChanged += _rectMgr_RectChanged;
                _rectMgr.RectRemoved += _rectMgr_RectRemoved;
                _rectMgr.EnabledChanged += _rectMgr_EnabledChanged;
                UpdateRectMgr();
                _rectMgr.SelectedChanged += delegate(object sender, EventArgs args)
                {
                    if (_calibrateRectMgr == null) return;
                    if (_rectMgr.SelectedItem == null) return;
                    _calibrateRectMgr.SelectedItem = null;
                };
                CreateCalibrateMgr(parent);
                return _rectMgr;
            }
            /// <summary>
            /// Also releases the calibration manager, whether or not a rectangle manager exists.
            /// </summary>
            internal void ReleaseRectMgr()
            {
                ReleaseCalibrateMgr();
                if (_rectMgr == null) return;
                _rectMgr.RectChanged -= _rectMgr_RectChanged;
                _rectMgr.RectRemoved -= _rectMgr_RectRemoved;
                _rectMgr.EnabledChanged -= _rectMgr_EnabledChanged;

                if (_rectMgr_SelectedChanged != null) _rectMgr.SelectedChanged -= _rectMgr_SelectedChanged;
                _rectMgr.Dispose();
                _rectMgr = null;
            }
            /// <summary>
            /// Updates the name shown on one region's shape after a rename, and does nothing while
            /// names are hidden. It chooses polygon or rectangle from the definition's isPolygon
            /// flag.
            /// </summary>
            internal void UpdateRegionName(int regionIndex)
            {
                if (!_showName) return;
                if (isPolygon)
                {
                    if (_mgr == null) return;
                    CPolygon polygon = _mgr.GetPolygon(regionIndex);
                    if (polygon == null) return;
                    polygon.name = _ivsSet.GetRegionNameDisplayText(regionIndex);
                }
                else
                {
                    if (_rectMgr == null) return;
                    CRect rect = _rectMgr.GetRectByIndex(regionIndex);
                    if (rect == null) return;
                    rect.Name = _ivsSet.GetRegionNameDisplayText(regionIndex);
                }
            }
            /// <summary>
            /// A removed rectangle leaves its region with an empty point list.
            /// </summary>
            private void _rectMgr_RectRemoved(object sender, CRectMgr.RectChangedEventArgs e)
            {
                if (e.Index < 0) return;
                if (e.Index >= ROIMax) return;
                _ivsSet.Regions[e.Index].Points.Clear();
            }
            /// <summary>
            /// Stores the rectangle as its four corners, in clockwise order, scaled to reference
            /// space. An empty rectangle leaves the region with no points. The rectangle's name is
            /// refreshed and the type marked changed.
            /// </summary>
            private void _rectMgr_RectChanged(object sender, CRectMgr.RectChangedEventArgs e)
            {
                if (e.Index < 0) return;
                if (e.Index >= ROIMax) return;
                _ivsSet.Regions[e.Index].Points.Clear();
                if (!e.Rect.Rect.IsEmpty) _ivsSet.Regions[e.Index].Points.AddRange(pts_from_view(new List<Point>(libTools.CDrawing.RectangleToPoints(e.Rect.Rect, CDrawing.RectToPointsModes.clockwise)), _rectMgr.container.ClientSize));
                e.Rect.Name = _showName ? _ivsSet.GetRegionNameDisplayText(e.Index) : string.Empty;
                _changed = true;
            }
            /// <summary>
            /// Mirrors the enabled state toggled on the rectangle into the region, marking changed
            /// only on a real difference.
            /// </summary>
            private void _rectMgr_EnabledChanged(object sender, CRectMgr.RectChangedEventArgs e)
            {
                if (e.Index < 0) return;
                if (e.Index >= ROIMax) return;
                if (e.Rect.Enabled == _ivsSet.Regions[e.Index].enabled) return;
                _ivsSet.Regions[e.Index].enabled = e.Rect.Enabled;
                _changed = true;
            }
            /// <summary>
            /// Rebuilds each rectangle slot from the settings. A region needs at least four points
            /// to be drawn and otherwise gets an empty rectangle. Slots beyond the number of
            /// regions are removed.
            /// </summary>
            private void UpdateRectMgr()
            {
                if (_rectMgr == null) return;

                for (int i = 0; i < _rectMgr.Count; i++)
                {
                    if (i < _ivsSet.Regions.Count)
                    {
                        Rectangle rect = Rectangle.Empty;
                        if (_ivsSet.Regions[i].Points != null && _ivsSet.Regions[i].Points.Count >= 4)
                            rect = CDrawing.PointsToRectangle(pts_to_view(_ivsSet.Regions[i].Points, _rectMgr.container.ClientSize).ToArray());

                        CRect r = _rectMgr.SetRect(i, rect);
                        if (r != null)
                        {
                            r.Enabled = _ivsSet.Regions[i].enabled;
                            r.Name = _showName ? _ivsSet.GetRegionNameDisplayText(i) : string.Empty;
                        }
                    }
                    else
                    {
                        _rectMgr.Remove(i);
                    }
                }
            }
            /// <summary>
            /// Returns null and creates nothing when the type has no ROI. Every polygon slot is
            /// limited to the definition's maximum point count before the points are loaded. The
            /// extra handler deselects the calibration rectangle when a polygon becomes active.
            /// </summary>
            internal CPolygonMgr CreatePolygonMgr(Control parent, EventHandler mgr_ActivateChanged)
            {
                if (ROIMax <= 0) return null;
                _mgr = new CPolygonMgr(ROIMax, parent);
                _mgr.PointsChanged += mgr_PointsChanged;
                if (mgr_ActivateChanged != null) _mgr.ActivatedPolygonChanged += (_mgr_ActivateChanged = mgr_ActivateChanged);
                int i = 0;
                while (i < _mgr.AreaCountMax)
                {
                    _mgr.GetPolygon(i++).LineCountMax = PointMax;
                }
                UpdatePolygonMgr();
                _mgr.ActivatedPolygonChanged += delegate(object sender, EventArgs args)
                {
                    if (_calibrateRectMgr == null) return;
                    if (_mgr.ActivatedPolygon == null) return;
                    _calibrateRectMgr.SelectedItem = null;
                };
                CreateCalibrateMgr(parent);
                return _mgr;
            }
            /// <summary>
            /// Does not release the calibration manager. ReleaseRectMgr does that, and CheckPolygon
            /// calls both.
            /// </summary>
            internal void ReleasePolygonMgr()
            {
                if (_mgr == null) return;
                _mgr.PointsChanged -= mgr_PointsChanged;
                if (_mgr_ActivateChanged != null) _mgr.ActivatedPolygonChanged -= _mgr_ActivateChanged;
                _mgr.Dispose();
                _mgr = null;
            }
            /// <summary>
            /// Redraws whichever managers exist. Callers use it after changing region points,
            /// enabled flags or fire and smoke options.
            /// </summary>
            internal void UpdateMgr()
            {
                UpdatePolygonMgr();
                UpdateRectMgr();
            }
            /// <summary>
            /// Copies each region's points, enabled flag and name (when shown) into its polygon
            /// slot, scaled to the view. Slots without a region get null points.
            /// </summary>
            private void UpdatePolygonMgr()
            {
                if (_mgr == null) return;
                for (int i = 0; i < _mgr.AreaCountMax; i++)
                {
                    if (i < _ivsSet.Regions.Count)
                    {
                        _mgr.GetPolygon(i).Points = pts_to_view(_ivsSet.Regions[i].Points, _mgr.Parent.ClientSize).ToArray();
                        _mgr.GetPolygon(i).Enabled = _ivsSet.Regions[i].enabled;
                        _mgr.GetPolygon(i).name = _showName ? _ivsSet.GetRegionNameDisplayText(i) : string.Empty;
                    }
                    else
                    {
                        _mgr.GetPolygon(i).Points = null;
                    }
                }
            }
            /// <summary>
            /// Writes an edited polygon back to its region in reference coordinates. A polygon with
            /// no points empties the region's list rather than replacing it.
            /// </summary>
            internal void mgr_PointsChanged(object sender, CPolygonMgr.CPolygonChangedEventArgs e)
            {
                if (e.Polygon.Points == null) _ivsSet.Regions[e.Index].Points.Clear();
                else 
                {
                    _ivsSet.Regions[e.Index].Points = pts_from_view(new List<Point>(e.Polygon.Points), _mgr.Parent.ClientSize);
                }
                _changed = true;
            }
            #region Transform Methods
            /// <summary>
            /// Scale factors from reference space to the view, for example 480/320 = 1.5 and
            /// 360/240 = 1.5.
            /// </summary>
            private PointF ratio_to_view(Size viewSize)
            {
                return new PointF((float)viewSize.Width / (float)ReferenceSize.Width, (float)viewSize.Height / (float)ReferenceSize.Height);
            }
            private PointF ratio_from_view(Size viewSize)
            {
                return new PointF((float)ReferenceSize.Width / (float)viewSize.Width, (float)ReferenceSize.Height / (float)viewSize.Height);
            }
            /// <summary>
            /// Scales each coordinate and truncates toward zero through the int cast. The input
            /// list is not changed.
            /// </summary>
            private List<Point> trans_pts(List<Point> pts, PointF ratio)
            {
                List<Point> result = new List<Point>();
                foreach (Point pt in pts)
                {
                    result.Add(new Point((int)(pt.X * ratio.X), (int)(pt.Y * ratio.Y)));
                }
                return result;
            }
            private List<Point> pts_from_view(List<Point> pts, Size viewSize)
            {
                return trans_pts(pts, ratio_from_view(viewSize));
            }
            private List<Point> pts_to_view(List<Point> pts, Size viewSize)
            {
                return trans_pts(pts, ratio_to_view(viewSize));
            }

            /// <summary>
            /// Scales position and size separately. For example, (10, 10, 100, 50) at scale 1.5
            /// becomes (15, 15, 150, 75).
            /// </summary>
            private Rectangle trans_rect(Rectangle rect, PointF ratio)
            {
                return new Rectangle((int)(rect.Left * ratio.X), (int)(rect.Top * ratio.Y), (int)(rect.Width * ratio.X), (int)(rect.Height * ratio.Y));
            }
            private Rectangle rect_to_view(Rectangle rect, Size viewSize)
            {
                return trans_rect(rect, ratio_to_view(viewSize));
            }
            private Rectangle rect_from_view(Rectangle rect, Size viewSize)
            {
                return trans_rect(rect, ratio_from_view(viewSize));
            }
            #endregion
        }

        #endregion
    }
}
