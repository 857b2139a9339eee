/*
 * Carries one string that a sequence produces for output.
 */
using System;

namespace WelmeTia.Devices
{
	public class SequenceStringOutEventArgs : EventArgs
	{
		public string OutputString { get; set; }
	}
}
