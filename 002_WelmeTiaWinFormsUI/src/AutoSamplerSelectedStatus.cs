/*
 * Records whether one rack and sample position is selected; LiteDB stores the indexes and flag,
 * while the position text is derived when read.
 */
using System;
using LiteDB;
using WelmeTia.Devices.AS;

namespace WelmeTia.WinFormsUI
{
    public class AutoSamplerSelectedStatus : ICloneable
    {
		private AutoSamplerSelectedStatus() { }

		public int RackIndex { get; set; }
		public int SamplerIndex { get; set; }
		public bool SelectedStatus { get; set; }

		public static AutoSamplerSelectedStatus Create(int rackIndex, int sampleIndex, bool selectedStatus)
		{
			return new AutoSamplerSelectedStatus()
			{
				RackIndex = rackIndex,
				SamplerIndex = sampleIndex,
				SelectedStatus = selectedStatus,
			};
		}

		/// <summary>
		/// Excluded from storage because it is rebuilt from RackIndex and SamplerIndex on every
		/// read.
		/// </summary>
		[BsonIgnore]
		public string PositionString => new SamplePosition(RackIndex, SamplerIndex).ToString();

        #region ICloneable

        public object Clone()
		{
			// All three properties are value types, so this shallow copy shares no state with the
			// original.
			return MemberwiseClone();
		}

		#endregion
	}
}
