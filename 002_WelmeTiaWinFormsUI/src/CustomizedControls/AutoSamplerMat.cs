using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using WelmeTia.Devices.AS;

namespace WelmeTia.WinFormsUI.CustomizedControls
{
    public partial class AutoSamplerMat : UserControl
    {
        #region Members

        /// <summary>
        /// Single private storage for the public property CurrentMat
        /// </summary>
        Mat _currentMat;

        #endregion




        #region Protected Properties

        /// <summary>
        /// Standard Rack Collection
        /// May contain null AutoSamplerRack control at certain index
        /// </summary>
        protected List<AutoSamplerRack> CurrentStandardRackControls { get; }
            = new List<AutoSamplerRack>();

        /// <summary>
        /// Sample Rack Collection
        /// May contain null AutoSamplerRack control at certain index
        /// </summary>
        protected List<AutoSamplerRack> CurrentSampleRackControls { get; }
            = new List<AutoSamplerRack>();

        /// <summary>
        /// WashStation Collection
        /// May contain null AutoSamplerRack control at certain index
        /// </summary>
        protected List<AutoSamplerRack> CurrentWashStationControls { get; }
            = new List<AutoSamplerRack>();


        protected const int RackSpacing = 10;

        protected Point BeginningPositionSpacing { get; } = new Point(RackSpacing, RackSpacing);
        #endregion

        #region Constructor

        /// <summary>
        /// Constructor for UI deisgn; no mat yet
        /// </summary>
        public AutoSamplerMat()
        {
            InitializeComponent();
            RegisterEventHandlers();

            Initialize(null);
        }

        /// <summary>
        /// Constructor with Mat data; do the first time Relayout
        /// </summary>
        /// <param name="mat">Set the Mat of this control</param>
        public AutoSamplerMat(Mat mat)
        {
            InitializeComponent();
            RegisterEventHandlers();

            Initialize(mat);
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Get/set the current sampler mat;
        /// Note: Use Initialize() when setting CurrentMat
        /// Once set, re-initialize all sample racks with new layout
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Mat CurrentMat
        {
            get
            {
                return _currentMat;
            }
            private set
            {
                // A null value is ignored, so ClearAll and Initialize(null) keep the previous mat;
                // only non-null values replace it and rebuild the racks.
                if (value != null)
                {
                    _currentMat = value;
                    // Setting a mat always regenerates every rack control, so selections made
                    // before are lost.
                    SafeReLayout(true); // re-generate racks
                }
            }
        }

        public List<Rack> CurrentWashStationRacks
        {
            get { return CurrentMat?.WashStations; }
        }

        public List<Rack> CurrentStandardRacks
        {
            get { return CurrentMat?.StandardRacks; }
        }

        public List<Rack> CurrentSampleRacks
        {
            get { return CurrentMat?.SampleRacks; }
        }

        /// <summary>
        /// Get the selected sample positions
        /// </summary>
        public List<string> GetSelectedSampleNameList
        {
            get
            {
                List<string> nameList = new List<string>();

                // Names come in order: wash stations, then standards, then sample racks.
                foreach (AutoSamplerRack wsRack in CurrentWashStationControls
                    .Where(a => a != null))
                {
                    nameList.AddRange(wsRack.SelectedSampleNames);
                }

                foreach (AutoSamplerRack sdRack in CurrentStandardRackControls
                    .Where(a => a != null))
                {
                    nameList.AddRange(sdRack.SelectedSampleNames);
                }

                foreach (AutoSamplerRack smRack in CurrentSampleRackControls
                    .Where(a => a != null))
                {
                    nameList.AddRange(smRack.SelectedSampleNames);
                }

                return nameList;
            }
        }

        /// <summary>
        /// Get the selected sample positions
        /// </summary>
        public IList<SamplePosition> GetSelectedSamplePositionList
        {
            get
            {
                List<SamplePosition> positionList = new List<SamplePosition>();

                // Names that GetSamplePositionByPositionName cannot resolve are left out, so this
                // list can be shorter than the name list.
                foreach (string name in GetSelectedSampleNameList)
                {
                    SamplePosition position = SamplePosition.GetSamplePositionByPositionName(name);

                    if (position != null)
                    {
                        positionList.Add(position);
                    }
                }

                return positionList;
            }
        }

        /// <summary>
        /// Get the selection status of all WashStationRacks;
        /// The outer list represents the rack index,
        /// The inner list represent the sample position in the rack.
        /// </summary>
        public IList<IList<bool>> WashStationSelectedStatus
        {
            get
            {
                List<IList<bool>> boolListList = new List<IList<bool>>();

                foreach (AutoSamplerRack rack in CurrentWashStationControls)
                {
                    // A null slot adds an empty list, so the outer index stays aligned with the
                    // rack slot index.
                    if (rack != null)
                        boolListList.Add(rack.SelectedStatus);
                    else
                        boolListList.Add(
                            new List<bool>() { });
                }

                return boolListList;
            }
        }

        /// <summary>
        /// Get the selection status of all StandardRacks;
        /// The outer list represents the rack index,
        /// The inner list represent the sample position in the rack.
        /// </summary>
        public IList<IList<bool>> StandardSelectedStatus
        {
            get
            {
                List<IList<bool>> boolListList = new List<IList<bool>>();

                foreach (AutoSamplerRack rack in CurrentStandardRackControls)
                {
                    if (rack != null)
                        boolListList.Add(rack.SelectedStatus);
                    else
                        boolListList.Add(
                            new List<bool>() { });
                }

                return boolListList;
            }
        }

        /// <summary>
        /// Get the selection status of all SampleRacks;
        /// The outer list represents the rack index,
        /// The inner list represent the sample position in the rack.
        /// </summary>
        public IList<IList<bool>> SampleSelectedStatus
        {
            get
            {
                List<IList<bool>> boolListList = new List<IList<bool>>();

                foreach (AutoSamplerRack rack in CurrentSampleRackControls)
                {
                    if (rack != null)
                        boolListList.Add(rack.SelectedStatus);
                    else
                        boolListList.Add(
                            new List<bool>() { });
                }

                return boolListList;
            }
        }

        #endregion

        #region Public Methods

        public void Initialize(Mat mat, bool allowMultiSelect = true)
        {
            // clear all
            ClearAll();

            // save the mat
            CurrentMat = mat;
            // save allowMultiSelect
            AllowMultiSelect = allowMultiSelect;

            // sample racks will be initialized when setting CurrentMat

        }


        /// <summary>
        /// 0  rackIndex: WashStation (sampleIndex 0) or Standard (other sampleIndex)
        /// 1~ rackIndex: Sample
        /// </summary>
        public void SetSelectedStatus(
            int rackIndex, int sampleIndex,
            bool status)
        {
            // Rack index 0 is shared: sample index 0 means the first wash station, and any other
            // sample index means the first standard rack. Rack index n of 1 or more maps to sample
            // control n - 1; out-of-range indexes and null slots do nothing.
            if (rackIndex == 0)
            {
                if (sampleIndex == 0)
                {
                    if (CurrentWashStationControls.Count > 0)
                        CurrentWashStationControls[0]?.SetSelectedStatus(sampleIndex, status);
                }
                else
                {
                    if (CurrentStandardRackControls.Count > 0)
                        CurrentStandardRackControls[0]?.SetSelectedStatus(sampleIndex, status);
                }
            }
            else if (rackIndex > 0
                && rackIndex <= CurrentSampleRackControls.Count)
            {
                CurrentSampleRackControls[rackIndex - 1]?.SetSelectedStatus(sampleIndex, status);
            }
        }

        #endregion








        #region Clear/Remove/Dispose


        /// <summary>
        /// Fully dispose the current control including 
        /// all event handlers and contained objects
        /// </summary>
        protected void SafeDispose()
        {
            UnregisterEventHandlers();
            SafeDisposeRacks();
        }


        /// <summary>
        /// Clear internal racks controls without deleting the mat data;
        /// </summary>
        protected void SafeClearRacks()
        {
            // for sample racks, delete each rack
            // if null delete nothing
            SafeDisposeRacks();



            // finally, clear the lists
            CurrentStandardRackControls.Clear();
            // The lists are cleared only after SafeDisposeRacks has gone through them, since
            // disposal walks these same lists.
            CurrentSampleRackControls.Clear();
            CurrentWashStationControls.Clear();
        }

        private void SafeDisposeRacks()
        {
            foreach (AutoSamplerRack racks in
                CurrentStandardRackControls
                .Where(a => a != null))
            {
                Controls.Remove(racks);
                DisposeRack(racks);
            }


            foreach (AutoSamplerRack racks in
                CurrentSampleRackControls
                .Where(a => a != null))
            {
                Controls.Remove(racks);
                DisposeRack(racks);
            }


            foreach (AutoSamplerRack racks in
                CurrentWashStationControls
                .Where(a => a != null))
            {
                Controls.Remove(racks);
                DisposeRack(racks);
            }
        }

        private void DisposeRack(AutoSamplerRack rack)
        {
            if (rack != null)
            {
                // The handler is removed before Dispose so a disposed rack cannot raise selection
                // events back into this control.
                rack.SampleSelectStatusChanged -= OnSampleSelectStatusChanged_Delegate;
                rack.Enabled = false;
                rack.Visible = false;
                rack.Dispose();
            }
        }

        protected void ClearAll()
        {
            // clear layout
            SafeClearRacks();

            // clear data
            CurrentMat = null;
        }

        #endregion






        #region Layout


        protected virtual void SafeReLayout(bool isInitialization)
        {
            // if the thread that is calling me is not the UI thread
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(() =>
                {
                    SafeReLayout(isInitialization);
                }));

                return;
            }
            // else, we're good
            UnsafeReLayout(isInitialization);
        }

        private void UnsafeReLayout(bool isInitialization)
        {
            
            // A resize only moves and resizes existing controls and keeps their selection; null
            // slots are skipped.
            if (!isInitialization)
            {
                // if there are existing rack controls
                // they will be reLayout according to new size/location
                // null rack, however, will be ignored

                // wash stations
                for (int i = 0; i < CurrentWashStationControls.Count; i++)
                {
                    AutoSamplerRack rack = CurrentWashStationControls[i];

                    if (rack != null)
                    {

                        rack.Size = GetWashStationRackSize();
                        rack.Location = GetWashStationRackPosition(i);

                    }
                }

                // standards
                for (int i = 0; i < CurrentStandardRackControls.Count; i++)
                {
                    AutoSamplerRack rack = CurrentStandardRackControls[i];

                    if (rack != null)
                    {
                        rack.Size = GetStandardRackSize();
                        rack.Location = GetStandardRackPosition(i);
                    }
                }


                // racks
                for (int i = 0; i < CurrentSampleRackControls.Count; i++)
                {
                    AutoSamplerRack rack = CurrentSampleRackControls[i];

                    // Racks with no CurrentSampleRack are skipped, since GetSampleRackSize reads
                    // the rack's RackSize.
                    if (rack != null
                        && rack.CurrentSampleRack != null)
                    {
                        rack.Size = GetSampleRackSize(rack.CurrentSampleRack);
                        rack.Location = GetSampleRackPosition(i);
                    }
                }
            }
            else
            {
                if (CurrentMat != null)
                {
                    GenerateRacks();
                }
                // reset all
                else
                {
                    // Only the rack controls are cleared here; the null assignment inside ClearAll
                    // does not reach the setter's relayout, so this does not recurse.
                    ClearAll(); // don't reLayout again, because it gets into here again
                }


            }
            
        }
        #endregion



        #region Others

        protected void GenerateRacks()
        {
            // ClearAll sets CurrentMat to null, but the setter ignores null, so the mat is kept
            // and only the old rack controls are disposed.
            ClearAll();

            if (CurrentMat == null) return;

            {
                // 1. Initialize only if 
                // the Mat has provided the control in each list Count>0
                if ( CurrentMat.WashStations.Count > 0 &&
                    CurrentMat.StandardRacks.Count > 0 &&
                    CurrentMat.SampleRacks.Count > 0)
                {

                    // 1.0 WashStation
                    for (int i = 0; i < CurrentMat.WashStations.Count; i++)
                    {
                        // Wash stations are created with rack index 0, matching SetSelectedStatus,
                        // where rack index 0 with sample index 0 goes to the first wash station.
                        AutoSamplerRack washStationRackControl = CreateARack(
                            CurrentMat.WashStations[i].RackType,
                            0,
                            GetWashStationRackSize(),
                            GetWashStationRackPosition(i),
                            AllowMultiSelect);
                        CurrentWashStationControls.Add(washStationRackControl);
                        this.Controls.Add(washStationRackControl);
                    }

                    // 1.1 Standard
                    for (int i = 0; i < CurrentMat.StandardRacks.Count; i++)
                    {
                        // Standard racks share rack index 0 with the wash station (their sample
                        // indexes start at 1), as SetSelectedStatus and the autosampler read them.
                        AutoSamplerRack standardRackControl = CreateARack(
                            CurrentMat.StandardRacks[i].RackType,
                            i,
                            GetStandardRackSize(),
                            GetStandardRackPosition(i),
                            AllowMultiSelect);
                        CurrentStandardRackControls.Add(standardRackControl);
                        this.Controls.Add(standardRackControl);
                    }

                    // 1.2 Sample
                    int rackSizeTemp = 0;
                    // A rack with RackSize > 1 covers the next RackSize - 1 slots, which get a
                    // null entry so list index i still matches SampleRacks index i. E.g. sizes
                    // [2,1,1,3,1,1] give controls at 0, 2, 3 and nulls at 1, 4, 5.
                    for (int i = 0; i < CurrentMat.SampleRacks.Count; i++)
                    {
                        // While rackSizeTemp is positive, the rack at i is covered by an earlier,
                        // larger rack and gets no control of its own.
                        if (rackSizeTemp > 0)
                        {
                            rackSizeTemp--;
                            CurrentSampleRackControls.Add(null);
                        }

                        else
                        {
                            if (CurrentMat.SampleRacks[i].RackSize > 1)
                                rackSizeTemp = CurrentMat.SampleRacks[i].RackSize - 1;

                            // The rack index is the slot position plus one, so a rack after a
                            // multi-slot rack skips the covered indexes.
                            AutoSamplerRack sampleRackControl = CreateARack(
                                CurrentMat.SampleRacks[i].RackType,
                                i+1,
                                GetSampleRackSize(CurrentMat.SampleRacks[i]),
                                GetSampleRackPosition(i),
                                AllowMultiSelect);
                            CurrentSampleRackControls.Add(sampleRackControl);
                            this.Controls.Add(sampleRackControl);
                        }

                    }

                }

            }
        }


        protected AutoSamplerRack CreateARack(
            Rack.AutoSamplerRackType rackType,
            int rackIndex,
            Size size,
            Point location,
            bool allowMultiSelect = false)
        {
            AutoSamplerRack rack = AutoSamplerRackFactory.Create(rackType, rackIndex);
            rack.SampleSelectStatusChanged += OnSampleSelectStatusChanged_Delegate;
            rack.Size = size;
            rack.Location = location;
            rack.AllowMultiSelect = allowMultiSelect;
            foreach (AutoSamplerRack.PropertyType type in Enum.GetValues(typeof(AutoSamplerRack.PropertyType)))
                ChangeProperties(type, rack);

            return rack;
        }




        // declarations
        public event EventHandler SampleSelectStatusChanged;

        EventHandler _OnSampleSelectStatusChanged_Delegate;

        /// <summary>
        /// One cached delegate instance is used so that DisposeRack's -= removes the same handler
        /// CreateARack added.
        /// </summary>
        EventHandler OnSampleSelectStatusChanged_Delegate
        {
            get
            {
                if (_OnSampleSelectStatusChanged_Delegate == null)
                {
                    _OnSampleSelectStatusChanged_Delegate =
                        new EventHandler(OnSampleSelectStatusChanged);
                }
                return _OnSampleSelectStatusChanged_Delegate;
            }
        }

        /// <summary>
        /// When multi-select is off on both the mat and the sending rack, and the sender now holds
        /// a pick, every other rack with a pick is cleared, so picks stay in one rack. The event is
        /// raised to subscribers in every case.
        /// </summary>
        protected void OnSampleSelectStatusChanged(Object sender, EventArgs e)
        {
            // deselect others if not allow multi select
            if (!AllowMultiSelect && sender != null)
            {
                AutoSamplerRack handlingRack = sender as AutoSamplerRack;

                if (handlingRack != null)
                {
                    AutoSamplerRack rack = handlingRack;

                    // if the current rack is a multi-select, do nothing
                    // if no sample has been picked, do nothing
                    if (!rack.AllowMultiSelect &&
                        rack.HasPickedSample)
                    {
                        // deselect others, excluding current control
                        foreach (AutoSamplerRack com in CurrentWashStationControls)
                        {
                            // Equals leaves out the sending rack, so its new pick is kept.
                            if (com != null && 
                                !(com.Equals(rack)) &&
                                com.HasPickedSample)
                            {
                                com.SafeDeselectAll();
                            }
                        }

                        foreach (AutoSamplerRack com in CurrentStandardRackControls)
                        {
                            if (com != null &&
                                !(com.Equals(rack)) &&
                                com.HasPickedSample)
                            {
                                com.SafeDeselectAll();
                            }
                        }

                        foreach (AutoSamplerRack com in CurrentSampleRackControls)
                        {
                            if (com != null &&
                                !(com.Equals(rack)) &&
                                com.HasPickedSample)
                            {
                                com.SafeDeselectAll();
                            }
                        }
                    } // if
                } // if
            } // if

            SampleSelectStatusChanged?.Invoke(sender, e);
        }


        #endregion

        #region EventHandling

        protected void UnregisterEventHandlers()
        {
            // must have
            this.SizeChanged -= AutoSamplerMat_SizeChanged;
        }

        protected void RegisterEventHandlers()
        {
            // must have
            this.SizeChanged += AutoSamplerMat_SizeChanged;

            // added for loading delayed properties
            this.Load += AutoSamplerMat_Load;

        }

        /// <summary>
        /// The multi-select flag is pushed to all racks again on Load, so racks built before the
        /// handle existed still get the current value.
        /// </summary>
        private void AutoSamplerMat_Load(object sender, EventArgs e)
        {
            AllowMultiSelectChanged(_AllowMultiSelect);
        }

        private void AutoSamplerMat_SizeChanged(object sender, EventArgs e)
        {
            SafeReLayout(false);
        }

        #endregion



        #region Properties

        bool _AllowMultiSelect = false;
        /// <summary>
        /// True: allow more than one sample to be selected in one rack;
        /// False: only one sample can be selected per rack
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool AllowMultiSelect
        {
            get
            {
                return _AllowMultiSelect;
            }
            set
            {
                // Setting the same value does nothing; AllowMultiSelectChanged sets the field and
                // updates the racks.
                if (_AllowMultiSelect != value)
                {
                    AllowMultiSelectChanged(value);
                }
            }
        }
        protected void AllowMultiSelectChanged(bool newValue)
        {
            _AllowMultiSelect = newValue;

            // change the state of rack control
            SafeChangeAllowMultiSelect(newValue);
        }
        /// <summary>
        /// Safely change the allowance of multi-select of current sample rack; 
        /// will not change when
        /// sample rack is null
        /// </summary>
        public void SafeChangeAllowMultiSelect(bool newValue)
        {
            // if the thread that is calling me is not the UI thread
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(() =>
                {
                    UnsafeChangeAllowMultiSelect(newValue);
                }));
                return;
            }
            // else, we're good
            UnsafeChangeAllowMultiSelect(newValue);
        }
        protected void UnsafeChangeAllowMultiSelect(bool newValue)
        {

            // wash station
            if (CurrentWashStationRacks != null)
            {
                foreach (AutoSamplerRack rack in
                CurrentWashStationControls)
                {
                    if (rack != null)
                    {
                        rack.AllowMultiSelect = newValue;
                    }
                }
            }
            // standard
            if (CurrentStandardRacks != null)
            {
                foreach (AutoSamplerRack rack in
                CurrentStandardRackControls)
                {
                    if (rack != null)
                    {
                        rack.AllowMultiSelect = newValue;
                    }
                }
            }
            // sample
            if (CurrentSampleRacks != null)
            {
                foreach (AutoSamplerRack rack in
                CurrentSampleRackControls)
                {
                    if (rack != null)
                    {
                        rack.AllowMultiSelect = newValue;
                    }
                }
            }

        }



        /// <summary>
        /// Safely deselect all selected samples
        /// </summary>
        public void SafeDeselectAll()
        {
            // if the thread that is calling me is not the UI thread
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(() =>
                {
                    UnsafeDeselectAll();
                }));

                return;
            }
            // else, we're good
            UnsafeDeselectAll();
                
        }
        protected void UnsafeDeselectAll()
        {
            if (CurrentWashStationControls != null)
            {
                foreach (AutoSamplerRack rack in CurrentWashStationControls)
                {
                    rack?.SafeDeselectAll();
                }
            }

            if (CurrentStandardRacks != null)
            {
                foreach (AutoSamplerRack rack in CurrentStandardRackControls)
                {
                    rack?.SafeDeselectAll();
                }
            }

            if (CurrentSampleRacks != null)
            {
                foreach (AutoSamplerRack rack in CurrentSampleRackControls)
                {
                    rack?.SafeDeselectAll();
                }
            }

        }










        /// <summary>
        /// The vertical/horizontal spacing of each circle control
        /// </summary>
        int _CircleSpacing = 8;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int CircleSpacing
        {
            get
            {
                return _CircleSpacing;
            }
            set
            {
                _CircleSpacing = value;

                ChangeProperties(AutoSamplerRack.PropertyType.CircleSpacing);
            }
        }


        /// <summary>
        /// Width of pen when this sample is selected; default 4px
        /// </summary>
        private int _PressedPenWidth = 4;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int PressedPenWidth
        {
            get
            {
                // A width of zero or less reads as 1, but racks get the stored raw value through
                // ChangeProperties.
                if (_PressedPenWidth <= 0)
                    return 1;
                else
                    return _PressedPenWidth;
            }
            set
            {
                _PressedPenWidth = value;

                ChangeProperties(AutoSamplerRack.PropertyType.PressedPenWidth);
            }
        }


        /// <summary>
        /// Fore Color when this sample is selected and not mouse hover; default Color.DarkBlue
        /// </summary>
        private Color _PressedForeColor = Color.DarkBlue;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color PressedForeColor
        {
            get
            {
                return _PressedForeColor;
            }
            set
            {
                _PressedForeColor = value;

                ChangeProperties(AutoSamplerRack.PropertyType.PressedForeColor);
            }
        }


        /// <summary>
        /// Back Color when this sample is selected and not mouse hover; default DefaultBackColor
        /// </summary>
        private Color _PressedBackColor = Control.DefaultBackColor;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color PressedBackColor
        {
            get
            {
                return _PressedBackColor;
            }
            set
            {
                _PressedBackColor = value;

                ChangeProperties(AutoSamplerRack.PropertyType.PressedBackColor);
            }
        }


        /// <summary>
        /// Fore Color when this sample is selected and mouse is hovering; default Color.Navy
        /// </summary>
        private Color _MouseHoverPressedForeColor = Color.Navy;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color MouseHoverPressedForeColor
        {
            get
            {
                return _MouseHoverPressedForeColor;
            }
            set
            {
                _MouseHoverPressedForeColor = value;
                ChangeProperties(AutoSamplerRack.PropertyType.MouseHoverPressedForeColor);
            }
        }


        /// <summary>
        /// Back Color when this sample is selected and mouse is hovering; default LightGray
        /// </summary>
        private Color _MouseHoverPressedBackColor = Color.LightGray;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color MouseHoverPressedBackColor
        {
            get
            {
                return _MouseHoverPressedBackColor;
            }
            set
            {
                _MouseHoverPressedBackColor = value;
                ChangeProperties(AutoSamplerRack.PropertyType.MouseHoverPressedBackColor);
            }
        }


        /// <summary>
        /// Width of pen when this sample is unselected; default 2px
        /// </summary>
        private int _UnpressedPenWidth = 2;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int UnpressedPenWidth
        {
            get
            {
                if (_UnpressedPenWidth <= 0)
                    return 1;
                else
                    return _UnpressedPenWidth;
            }
            set
            {
                _UnpressedPenWidth = value;
                ChangeProperties(AutoSamplerRack.PropertyType.UnpressedPenWidth);
            }
        }


        /// <summary>
        /// Fore Color when this sample is unselected and not mouse hover; default SystemColors.ControlText
        /// </summary>
        private Color _UnpressedForeColor = Control.DefaultForeColor;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color UnpressedForeColor
        {
            get
            {
                return _UnpressedForeColor;
            }
            set
            {
                _UnpressedForeColor = value;

                ChangeProperties(AutoSamplerRack.PropertyType.UnpressedForeColor);
            }
        }


        /// <summary>
        /// Back Color when this sample is unselected and not mouse hover; default DefaultBackColor
        /// </summary>
        private Color _UnpressedBackColor = Control.DefaultBackColor;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color UnpressedBackColor
        {
            get
            {
                return _UnpressedBackColor;
            }
            set
            {
                _UnpressedBackColor = value;

                ChangeProperties(AutoSamplerRack.PropertyType.UnpressedBackColor);
            }
        }


        /// <summary>
        /// Fore Color when this sample is unselected and mouse is hovering; default SystemColors.ControlText
        /// </summary>
        private Color _MouseHoverUnpressedForeColor = Control.DefaultForeColor;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color MouseHoverUnpressedForeColor
        {
            get
            {
                return _MouseHoverUnpressedForeColor;
            }
            set
            {
                _MouseHoverUnpressedForeColor = value;

                ChangeProperties(AutoSamplerRack.PropertyType.MouseHoverUnpressedForeColor);
            }
        }


        /// <summary>
        /// Back Color when this sample is unselected and mouse is hovering; default LightGray;
        /// </summary>
        private Color _MouseHoverUnpressedBackColor = Color.LightGray;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Color MouseHoverUnpressedBackColor
        {
            get
            {
                return _MouseHoverUnpressedBackColor;
            }
            set
            {
                _MouseHoverUnpressedBackColor = value;

                ChangeProperties(AutoSamplerRack.PropertyType.MouseHoverUnpressedBackColor);
            }
        }




        /// <summary>
        /// Racks that exist now get the value; CreateARack gives it to racks created later.
        /// </summary>
        protected void ChangeProperties(AutoSamplerRack.PropertyType type)
        {
            foreach (AutoSamplerRack rack in CurrentWashStationControls)
            {
                if (rack != null)
                {
                    ChangeProperties(type, rack);
                }
            }

            foreach (AutoSamplerRack rack in CurrentStandardRackControls)
            {
                if (rack != null)
                {
                    ChangeProperties(type, rack);
                }
            }

            foreach (AutoSamplerRack rack in CurrentSampleRackControls)
            {
                if (rack != null)
                {
                    ChangeProperties(type, rack);
                }
            }
        }

        protected void ChangeProperties(AutoSamplerRack.PropertyType type, AutoSamplerRack rack)
        {
            if (rack != null)
            {
                switch (type)
                {
                    case AutoSamplerRack.PropertyType.CircleSpacing:
                        rack.CircleSpacing = _CircleSpacing;
                        break;
                    // Font changes are not passed on to the racks.
                    case AutoSamplerRack.PropertyType.Font:

                        break;
                    case AutoSamplerRack.PropertyType.MouseHoverPressedBackColor:
                        rack.MouseHoverPressedBackColor = _MouseHoverPressedBackColor;
                        break;
                    case AutoSamplerRack.PropertyType.MouseHoverPressedForeColor:
                        rack.MouseHoverPressedForeColor = _MouseHoverPressedForeColor;
                        break;
                    case AutoSamplerRack.PropertyType.MouseHoverUnpressedBackColor:
                        rack.MouseHoverUnpressedBackColor = _MouseHoverUnpressedBackColor;
                        break;
                    case AutoSamplerRack.PropertyType.MouseHoverUnpressedForeColor:
                        rack.MouseHoverUnpressedForeColor = _MouseHoverUnpressedForeColor;
                        break;
                    case AutoSamplerRack.PropertyType.PressedBackColor:
                        rack.PressedBackColor = _PressedBackColor;
                        break;
                    case AutoSamplerRack.PropertyType.PressedForeColor:
                        rack.PressedForeColor = _PressedForeColor;
                        break;
                    case AutoSamplerRack.PropertyType.PressedPenWidth:
                        rack.PressedPenWidth = _PressedPenWidth;
                        break;
                    case AutoSamplerRack.PropertyType.UnpressedBackColor:
                        rack.UnpressedBackColor = _UnpressedBackColor;
                        break;
                    case AutoSamplerRack.PropertyType.UnpressedForeColor:
                        rack.UnpressedForeColor = _UnpressedForeColor;
                        break;
                    case AutoSamplerRack.PropertyType.UnpressedPenWidth:
                        rack.UnpressedPenWidth = _UnpressedPenWidth;
                        break;
                    default:
                        break;
                }
            }
        }

        #endregion






        #region RelatedSizeAndLocation

        protected Size GetWashStationRackSize()
        {
            MatLayout matLayout = CurrentMat?.MatLayout;

            if (matLayout != null)
            {
                Size RacksAreaSize = GetRacksAreaSize();
                return new Size(
                    (int)(RacksAreaSize.Width * matLayout.WashStationsAreaSizeRatio.Width),
                    (int)(RacksAreaSize.Height * matLayout.WashStationsAreaSizeRatio.Height));
            }
            else
            {
                // All layout getters need a mat with a MatLayout and throw
                // InvalidOperationException otherwise; they are called only while a mat is set.
                throw new InvalidOperationException(
                    "Mat or MatLayout is null - " +
                    "protected Size GetWashStationRackSize()");
            }

        }




        /// <summary>
        /// Calculate the size of standard rack
        /// </summary>
        protected Size GetStandardRackSize()
        {
            MatLayout matLayout = CurrentMat?.MatLayout;

            if (matLayout != null)
            {
                Size RacksAreaSize = GetRacksAreaSize();
                // The standard rack shares the wash station's height and takes the rest of the
                // racks-area width, so the two sit side by side in one band.
                Size washStationRackSize = GetWashStationRackSize();
                return new Size(
                    RacksAreaSize.Width - washStationRackSize.Width,
                    washStationRackSize.Height);
            }
            else
            {
                throw new InvalidOperationException(
                    "Mat or MatLayout is null - " +
                    "protected Size GetStandardRackSize()");
            }

        }

        

        /// <summary>
        /// Get the size of an OEM sample rack, without respect to number of rack size
        /// </summary>
        protected Size GetOEMSampleRackSize()
        {
            // Sample rack positions are spaced by the size of a single-slot OEM rack, so a rack
            // spanning N slots lands where N single racks would begin and fills those N slots.
            return GetSampleRackSize(RackFactory.Create(
                Rack.AutoSamplerRackType.Original_3_By_7));
        }

        /// <summary>
        /// Calculate the size of 1 sample rack by dividing the maximum number of rack
        /// NOTE: no check is done to provide the position of sample rack beyond MaxRackCount
        /// such that out of array exception could occur when trying to place rack beyond MaxRackCount
        /// using GetSampleRackPosition(int sampleRackIndex)
        /// </summary>
        protected Size GetSampleRackSize(Rack rack)
        {
            MatLayout matLayout = CurrentMat?.MatLayout;
            int? maxNumber = CurrentMat?.MaxNumberOfSampleRack;

            if (matLayout != null && maxNumber != null)
            {

                // get the total samples area size
                Size RacksAreaSize = GetRacksAreaSize();

                // single column
                if (matLayout.ColumnsOfSampleRacks == 1)
                {

                    // The height is truncated to a whole per-slot height first, then multiplied by
                    // RackSize; e.g. area height 291, ratio 1.0, max 10, RackSize 2 gives 291 / 10
                    // = 29, then 29 * 2 = 58.
                    return new Size(
                        (int)(RacksAreaSize.Width * matLayout.SamplesAreaSizeRatio.Width),
                        (int)(RacksAreaSize.Height * matLayout.SamplesAreaSizeRatio.Height)
                        / (int)maxNumber
                        * rack.RackSize);
                }
                // multiple columns
                else if (matLayout.ColumnsOfSampleRacks > 1)
                {

                    // With several columns, slots per column round up; e.g. max 10 racks in 3
                    // columns gives Ceiling(10 / 3) = 4 rows, so each slot is a quarter of the
                    // samples area height.
                    return new Size(
                        (int)(RacksAreaSize.Width * matLayout.SamplesAreaSizeRatio.Width
                        / matLayout.ColumnsOfSampleRacks),
                        (int)(RacksAreaSize.Height * matLayout.SamplesAreaSizeRatio.Height)
                        / (int)Math.Ceiling((double)maxNumber / matLayout.ColumnsOfSampleRacks)
                        * rack.RackSize);
                }
                // illegal number of ColumnsOfSampleRacks
                else
                {
                    // ColumnsOfSampleRacks must be 1 or more; zero or less throws instead of
                    // dividing by zero.
                    throw new InvalidOperationException(
                        "MatLayout.ColumnsOfSampleRacks must be a positive integer - " +
                        "protected Size GetSampleRackSize()");
                }
            }
            // Mat is null
            else
            {
                throw new InvalidOperationException(
                    "Mat or MatLayout is null - " +
                    "protected Size GetSampleRackSize()");
            }
            
        }



        protected Point GetWashStationRackPosition(int washStationRackIndex = 0)
        {
            MatLayout matLayout = CurrentMat?.MatLayout;

            if (matLayout != null)
            {
                // The index argument is not used; every wash station gets the same location.
                Size RacksAreaSize = GetRacksAreaSize();
                // the position of rack index 0
                return new Point(
                    (int)(RacksAreaSize.Width * matLayout.WashStationsAreaPositionRatio.X
                    + BeginningPositionSpacing.X),
                    (int)(RacksAreaSize.Height * matLayout.WashStationsAreaPositionRatio.Y
                    + BeginningPositionSpacing.Y));
            }
            else
            {

                throw new InvalidOperationException(
                    "Mat or MatLayout is null - " +
                    "protected Point GetWashStationRackPosition(int washStationRackIndex = 0)");
            }
        }




        /// <summary>
        /// Get the position to display standard rack.
        /// Note that standardRackIndex does not have effect on position
        /// </summary>
        /// <param name="standardRackIndex"></param>
        protected Point GetStandardRackPosition(int standardRackIndex)
        {
            MatLayout matLayout = CurrentMat?.MatLayout;

            if (matLayout != null)
            {
                // standardRackIndex is not used, so every standard rack gets the same location.
                Size RacksAreaSize = GetRacksAreaSize();
                // the position of rack index 0
                return new Point(
                    (int)(RacksAreaSize.Width * matLayout.StandardsAreaPositionRatio.X
                    + BeginningPositionSpacing.X),
                    (int)(RacksAreaSize.Height * matLayout.StandardsAreaPositionRatio.Y
                    + BeginningPositionSpacing.Y)); 
            }
            else
            {

                throw new InvalidOperationException(
                    "Mat or MatLayout is null - " +
                    "protected Point GetStandardRackPosition(int standardRackIndex)");
            }
        }


        /// <summary>
        /// Return the position where sampleRackIndex should be
        /// </summary>
        /// <param name="sampleRackIndex"></param>
        protected Point GetSampleRackPosition(int sampleRackIndex)
        {
            if (CurrentMat == null)
                throw new InvalidOperationException(
                    "Mat/MatLayout/SampleRacks is null - " +
                    "protected Point GetSampleRackPosition(int sampleRackIndex)");


            MatLayout matLayout = CurrentMat.MatLayout;
            List<Rack> sampleRacks = CurrentMat.SampleRacks;
            int maxRackCount = CurrentMat.MaxNumberOfSampleRack;

            if (matLayout == null || sampleRacks == null)
                throw new InvalidOperationException(
                    "Mat/MatLayout/SampleRacks is null - " +
                    "protected Point GetSampleRackPosition(int sampleRackIndex)");

            // allowed maximum rack count = provided rack count / max rack count
            int allowedMaxRackCount =
                sampleRacks.Count > maxRackCount ? maxRackCount : sampleRacks.Count;

            // Valid indexes run from 0 to the smaller of SampleRacks.Count and
            // MaxNumberOfSampleRack, minus one; outside that an InvalidOperationException is
            // thrown rather than a position off the samples area.
            if (sampleRackIndex < 0 || sampleRackIndex > allowedMaxRackCount - 1)
                throw new InvalidOperationException(
                    "sampleRackIndex is out of range - " +
                        "protected Point GetSampleRackPosition(int sampleRackIndex)");


            // Get Required size parameters
            Size RacksAreaSize = GetRacksAreaSize();
            Point SamplesAreaBeginningPosition = new Point(
                    (int)(RacksAreaSize.Width * matLayout.SamplesAreaPositionRatio.X),
                    (int)(RacksAreaSize.Height * matLayout.SamplesAreaPositionRatio.Y));
            // OEM sample rack size // !WARNING! it doesn't consider actual rack size
            Size singleSampleRackSize = GetOEMSampleRackSize();

            // one column
            if (matLayout.ColumnsOfSampleRacks == 1)
            {
                return new Point(
                    SamplesAreaBeginningPosition.X
                    + BeginningPositionSpacing.X,
                    SamplesAreaBeginningPosition.Y
                        + singleSampleRackSize.Height * sampleRackIndex
                        + BeginningPositionSpacing.Y);
            }
            // multiple columns
            else if (matLayout.ColumnsOfSampleRacks > 1)
            {
                if (matLayout.ColumnFirst)
                {
                    // Column-first fills one column top to bottom before moving right; e.g. max
                    // 10, 3 columns gives 4 per column, so index 5 goes to column 1, row 1.
                    int maxRackCountPerColumn =
                        (int)Math.Ceiling((double)CurrentMat.MaxNumberOfSampleRack
                        / matLayout.ColumnsOfSampleRacks);

                    int resultingColumnIndex = sampleRackIndex / maxRackCountPerColumn;
                    return new Point(
                        SamplesAreaBeginningPosition.X
                        + singleSampleRackSize.Width * resultingColumnIndex
                        + BeginningPositionSpacing.X,
                        SamplesAreaBeginningPosition.Y
                        + singleSampleRackSize.Height
                            * (sampleRackIndex % maxRackCountPerColumn)
                        + BeginningPositionSpacing.Y);
                }
                else
                {
                    // Row-first fills across first; e.g. 3 columns, index 5 goes to column 2, row
                    // 1.
                    int resultingColumnIndex = 
                        sampleRackIndex % matLayout.ColumnsOfSampleRacks;
                    return new Point(
                        SamplesAreaBeginningPosition.X
                        + singleSampleRackSize.Width * resultingColumnIndex
                        + BeginningPositionSpacing.X,
                        SamplesAreaBeginningPosition.Y
                        + singleSampleRackSize.Height
                            * (sampleRackIndex / matLayout.ColumnsOfSampleRacks)
                        + BeginningPositionSpacing.Y);
                }
            }
            // illegal number of ColumnsOfSampleRacks
            else
            {
                throw new InvalidOperationException(
                    "MatLayout.ColumnsOfSampleRacks must be a positive integer - " +
                    "protected Point GetSampleRackPosition(int sampleRackIndex)");
            }
        }

        /// <summary>
        /// Get the size of area where racks are placed in
        /// </summary>
        protected Size GetRacksAreaSize()
        {
            // RackSpacing is trimmed from both sides of each dimension; e.g. a 314x311
            // control gives a 294x291 racks area, and every ratio in the layout methods scales
            // this area, not the full control.
            return new Size(
                Width - 2 * RackSpacing,
                Height - 2 * RackSpacing);
        }
        #endregion


    } // AutoSamplerMat
} // namespace WelmeTia.WinFormsUI.CustomizedControls
