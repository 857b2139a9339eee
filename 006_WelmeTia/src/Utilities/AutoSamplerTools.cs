/*
 * Computes sample positions for two rack layouts from fixed offsets and step sizes. For the
 * Syrelor_3_By_8 layout, the X and Y position methods take a rack index and a one-based sample
 * index. They add a per-rack shift to a multiple of a fixed step: the column multiple for X and
 * the row multiple for Y, with eight rows per column. For the full-size 3_5 layout, positions are
 * precomputed into two parallel fifteen-entry lists. Each entry in those lists is offset by a
 * shared shift. The two position methods share no state beyond these constants.
 */
namespace WelmeTia.Utilities
{
    public static class AutoSamplerTools
    {
        /// <summary>
        /// Per-rack origins for racks 1 to 3. The X and Y position methods pick one pair by rack
        /// index and add multiples of the step constants to it.
        /// </summary>
        public static readonly double Syrelor_3_By_8_Rack_1_Sample8_XShift = 35.8;
        public static readonly double Syrelor_3_By_8_Rack_1_Sample8_YShift = 0.9799999999999986;
        public static readonly double Syrelor_3_By_8_Rack_2_Sample8_XShift = 145.8;
        public static readonly double Syrelor_3_By_8_Rack_2_Sample8_YShift = 0.9799999999999986;
        public static readonly double Syrelor_3_By_8_Rack_3_Sample8_XShift = 253.8;
        public static readonly double Syrelor_3_By_8_Rack_3_Sample8_YShift = 1.4799999999999986;

        /// <summary>
        /// Spacing between adjacent columns (X) and adjacent rows (Y), used by the two
        /// Syrelor_3_By_8 position methods.
        /// </summary>
        public const double Syrelor_24RackXStep = 32.6;
        public const double Syrelor_24RackYStep = 28.93;
        public const double RelativeWashStationX_3_By_8_Rack = 12.0;
        public const double RelativeWashStationY_3_By_8_Rack = 10.56;

        public const double RelativeWashStationX_3_5_Rack = 12.0;
        public const double RelativeWashStationY_3_5_Rack = 10.56;

        public const double InchToMillimeter = 25.40;

        /// <summary>
        /// These shifts are declared before the lists that use them. Static readonly fields
        /// initialize in textual order, so moving the shifts below the lists would make the lists
        /// read 0 for the shift.
        /// </summary>
        public static readonly double FullSize_3_5_RackXShift = 66.0 - 74.999999999999986;
        public static readonly double FullSize_3_5_RackYShift = 0.0 - 0.0600000000000005;

        /// <summary>
        /// Index i holds sample i+1 of the full-size rack. Each X value repeats three times, so
        /// samples share an X in groups of three (indices 0–2, 3–5 and so on).
        /// </summary>
        public static readonly System.Collections.Generic.List<double> FullSize_3_5_Rack_SampleXPosList = new() { ( 64.97319999999999) + FullSize_3_5_RackXShift,
                                                                                                                  ( 64.97319999999999) + FullSize_3_5_RackXShift,
                                                                                                                  ( 64.97319999999999) + FullSize_3_5_RackXShift,
                                                                                                                  (135.00100) + FullSize_3_5_RackXShift,
                                                                                                                  (135.00100) + FullSize_3_5_RackXShift,
                                                                                                                  (135.00100) + FullSize_3_5_RackXShift,
                                                                                                                  (205.02879999999996) + FullSize_3_5_RackXShift,
                                                                                                                  (205.02879999999996) + FullSize_3_5_RackXShift,
                                                                                                                  (205.02879999999996) + FullSize_3_5_RackXShift,
                                                                                                                  (275.03119999999996) + FullSize_3_5_RackXShift,
                                                                                                                  (275.03119999999996) + FullSize_3_5_RackXShift,
                                                                                                                  (275.03119999999996) + FullSize_3_5_RackXShift,
                                                                                                                  (345.05900) + FullSize_3_5_RackXShift,
                                                                                                                  (345.05900) + FullSize_3_5_RackXShift,
                                                                                                                  (345.05900) + FullSize_3_5_RackXShift
                                                                                                                };

        /// <summary>
        /// Parallel to the X list, with the three Y values cycling so that index i uses row i % 3.
        /// For example, index 4 pairs the second X value with the second Y value.
        /// </summary>
        public static readonly System.Collections.Generic.List<double> FullSize_3_5_Rack_SampleYPosList = new() { ( 22.91080) + FullSize_3_5_RackYShift,  (102.86999999999999) + FullSize_3_5_RackYShift, (182.82920) + FullSize_3_5_RackYShift,
                                                                                                                  ( 22.91080) + FullSize_3_5_RackYShift,  (102.86999999999999) + FullSize_3_5_RackYShift, (182.82920) + FullSize_3_5_RackYShift,
                                                                                                                  ( 22.91080) + FullSize_3_5_RackYShift,  (102.86999999999999) + FullSize_3_5_RackYShift, (182.82920) + FullSize_3_5_RackYShift,
                                                                                                                  ( 22.91080) + FullSize_3_5_RackYShift,  (102.86999999999999) + FullSize_3_5_RackYShift, (182.82920) + FullSize_3_5_RackYShift,
                                                                                                                  ( 22.91080) + FullSize_3_5_RackYShift,  (102.86999999999999) + FullSize_3_5_RackYShift, (182.82920) + FullSize_3_5_RackYShift };

        public static double Syrelor_3_By_8_Rack_SampleXPos(int rackIndex, int sampleIndex)
        {
            // Eight samples fill one column: samples 1–8 give column 0, 9–16 give column 1, and
            // 17–24 give column 2. Integer division truncates toward zero, so sample index 0 also
            // gives column 0.
            int column = (sampleIndex - 1)/8;
            double Xshift = 0;

            // A rack index other than 1, 2 or 3 leaves the shift at 0 instead of failing. Example:
            // rack 2, sample 10 gives column 1, so X = 145.8 + 32.6 = 178.4.
            if(rackIndex == 1) Xshift = Syrelor_3_By_8_Rack_1_Sample8_XShift;
            if(rackIndex == 2) Xshift = Syrelor_3_By_8_Rack_2_Sample8_XShift;
            if(rackIndex == 3) Xshift = Syrelor_3_By_8_Rack_3_Sample8_XShift;

            return Xshift + column*Syrelor_24RackXStep;
        }

        public static double Syrelor_3_By_8_Rack_SampleYPos(int rackIndex, int sampleIndex)
        {
            // The row cycles 0–7 within a column; sample 10 gives row 1, so in rack 2 Y = 0.98 +
            // 28.93 ≈ 29.91. Sample index 0 gives row -1, because the C# remainder keeps the sign
            // of the dividend.
            int row = (sampleIndex - 1)%8;
            double Yshift = 0;

            if(rackIndex == 1) Yshift = Syrelor_3_By_8_Rack_1_Sample8_YShift;
            if(rackIndex == 2) Yshift = Syrelor_3_By_8_Rack_2_Sample8_YShift;
            if(rackIndex == 3) Yshift = Syrelor_3_By_8_Rack_3_Sample8_YShift;

            return Yshift + row*Syrelor_24RackYStep;
        }
    }
}
