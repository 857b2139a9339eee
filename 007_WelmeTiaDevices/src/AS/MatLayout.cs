/*
 * Abstract mat description for one sampler model: how many wash stations and racks of each kind it
 * holds, where the wash, standards and sample areas sit as fractions of the mat's size, how many
 * columns the sample racks form, and the largest rack size allowed at each position.
 */
using System.Collections.Generic;
using System.Drawing;

namespace WelmeTia.Devices.AS
{
    public abstract class MatLayout
    {
        public abstract int MaxNumberOfWashStations { get; }
        public abstract int MaxNumberOfStandardRacks { get; }
        public abstract int MaxNumberOfSampleRacks { get; }

        public abstract PointF WashStationsAreaPositionRatio { get; }
        public abstract SizeF WashStationsAreaSizeRatio { get; }

        public abstract PointF StandardsAreaPositionRatio { get; }
        public abstract SizeF StandardsAreaSizeRatio { get; }

        public abstract PointF SamplesAreaPositionRatio { get; }
        public abstract SizeF SamplesAreaSizeRatio { get; }

        public abstract int ColumnsOfSampleRacks { get; }
        public abstract bool ColumnFirst { get; }

        /// <summary>
        /// In each layout shown, the position indexes AllowedRackSizeAtPositions, so a position
        /// past that list's end throws.
        /// </summary>
        public abstract bool AllowOverSizeRack(int rackPositionIndex, int sizeOfRack);

        public abstract IList<int> AllowedRackSizeAtPositions { get; }
    }
}
#nullable disable
