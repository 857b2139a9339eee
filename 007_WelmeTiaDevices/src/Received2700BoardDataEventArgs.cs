/*
 * Carries one 2700 board reading: its value, its frame, and flags for first reading, board reading
 * and instrument polling.
 */
using System;
using WelmeTia.Devices.DataFrame;

namespace WelmeTia.Devices
{
	public class Received2700BoardDataEventArgs : EventArgs
	{
        public double DataPoint { get; set; } // current DataPoint

        public bool IsTheFirstReading { get; set; }

        public ReadFrameOf2700Board DataFrame { get; set; }

        public bool IsBoardReading { get; set; }

        public bool IsInstrumentPolling { get; set; }
    }
}
