/*
 * Extension methods that edit a BaseRunSequence's SequenceList and track the latest CommandEndTime
 * in SequenceStopTime. AddACommandList clears the list and feeds each command through AddACommand,
 * which checks it with IsValidCommandItem, raises the stop time and re-sorts the list.
 * DeleteACommand and UpdateACommand reset the stop time to double.MinValue and rescan it with
 * FindSequenceStopTime. UserFriendlyValueToETFValue separately clamps and formats a value for a
 * 2600 or 2700 command type.
 */
using WelmeTia.Utilities;

namespace WelmeTia.Devices.Sequence
{
    public static class RunSequenceTools
    {
        public static bool AddASequence(this BaseRunSequence target,
            BaseRunSequence input)
        {
            // Both arguments null-checked; the result of AddACommandList is passed on.
            if (target != null && input != null)
            {
                // AddACommandList clears target first, so the existing commands are replaced, not
                // added to.
                return target.AddACommandList(input.SequenceList);
            }

            return false;
        }

        public static bool AddACommandList(this BaseRunSequence target,
            IList<Command> cmdList)
        {
            // A null or empty list returns false and leaves target as it was; otherwise the result
            // is true even when every command is rejected.
            if (cmdList != null && target != null &&
                cmdList.Count > 0)
            {
                target.SequenceList.Clear(); // Clear all.
                target.SequenceStopTime = 0; // The new commands set it again.
                // Add new command list; invalid commands are skipped.
                for (int i = 0, c = cmdList.Count; i < c; i++)
                {
                    target.AddACommand(cmdList[i]);
                }

                return true;
            }

            return false;
        }

        public static bool AddACommand(this BaseRunSequence target,
            Command cmd)
        {
            if (target != null && cmd != null)
            {
                try
                {
                    // A rejected command returns false and leaves the list and stop time
                    // unchanged; exceptions are logged and also return false.
                    if (target.IsValidCommandItem(cmd))
                    {
                        if (cmd.CommandEndTime > target.SequenceStopTime)
                        {
                            target.SequenceStopTime = cmd.CommandEndTime;
                        }

                        target.SequenceList.Add(cmd);
                        // The whole list is re-sorted after each add using Command's default
                        // ordering, so positions of earlier commands can shift.
                        target.SequenceList.Sort(); // Sort again.

                        return true;
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
            }

            return false;
        }

        public static bool DeleteACommand(this BaseRunSequence target,
            int index)
        {
            if (target != null)
            {
                try
                {
                    target.SequenceList.RemoveAt(index);
                    // Resetting to double.MinValue lets the rescan lower the stop time when the
                    // removed command ended last; if the list is now empty it stays
                    // double.MinValue. A bad index is caught, logged and returns false.
                    target.SequenceStopTime = double.MinValue;
                    target.FindSequenceStopTime();
                    return true;
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
            }

            return false;
        }

        public static bool UpdateACommand(this BaseRunSequence target,
            int index, Command cmd)
        {
            if (target != null)
            {
                try
                {
                    if (target.IsValidCommandItem(cmd))
                    {
                        // The replacement goes in at the same index without re-sorting; a null cmd
                        // or an out-of-range index ends in the catch and returns false.
                        target.SequenceList[index] = cmd;
                        // Update Sequence StopTime as well, from every command: the replaced one
                        // may have been the last to end.
                        target.SequenceStopTime = double.MinValue;
                        target.FindSequenceStopTime();

                        return true;
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
            }

            return false;
        }

        /// <summary>
        /// Only raises SequenceStopTime and never lowers it, so callers reset it first when a
        /// command has been removed or replaced.
        /// </summary>
        public static void FindSequenceStopTime(this BaseRunSequence target)
        {
            if (target != null)
            {
                for (int i = 0, c = target.SequenceList.Count; i < c; i++)
                {
                    if (target.SequenceList[i].CommandEndTime > target.SequenceStopTime)
                    {
                        target.SequenceStopTime = target.SequenceList[i].CommandEndTime;
                    }
                }
            }
        }

        public static bool IsValidCommandItem(this BaseRunSequence target,
            Command cmd)
        {
            bool isValid = false;
            // Command Start Time must not be later than Command End Time.
            if (NumericTools.DblEqualOrLower(cmd.CommandStartTime, cmd.CommandEndTime, 0.1)) // minutes
            {
                // 2600 commands accept types 1–30 and 2700 commands accept types 1–400; any other
                // instrument type is invalid.
                if (cmd.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2600)
                {
                    if (cmd.SequenceCommandType > 0 &&
                        cmd.SequenceCommandType < 31)
                    {
                        isValid = true;
                    }
                }
                else if (cmd.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2700)
                {
                    if (cmd.SequenceCommandType > 0 &&
                        cmd.SequenceCommandType < 401)
                    {
                        isValid = true;
                    }
                }
            }

            return isValid;
        }

        public static string UserFriendlyValueToETFValue(this BaseRunSequence target,
            double value,
            Types.InstrumentTypeOf26002700 instrumentType,
            int commandType)
        {
            string returnString = "";

            // 2600
            if (instrumentType == Types.InstrumentTypeOf26002700.Instrument2600)
            {
                // Negatives become 0 for both instruments; a command type without a case returns
                // an empty string, and so does an unknown instrument.
                if (value < 0)
                {
                    value = 0;
                }

                switch (commandType)
                {
                    case 1:
                    case 2:
                        if (value > 100)
                        {
                            value = 100;
                        }
                        // Percent 0–100 maps to 0–254 with halves rounded up; e.g. 50 gives
                        // floor(127 + 0.5) = 127. Case 11 uses 4095 instead, so 50 gives 2048.
                        returnString = Math.Floor((value / 100) * 254.0d + 0.5).ToString();
                        break;

                    case 11:
                        if (value > 100)
                        {
                            value = 100;
                        }
                        returnString = Math.Floor((value / 100) * 4095.0d + 0.5).ToString();
                        break;

                    case 12:
                        // The conversion comes from DeviceTools.FriendlyValue_To_ETF_MFC_Value,
                        // without the clamp to 100.
                        returnString = DeviceTools.FriendlyValue_To_ETF_MFC_Value(value).ToString();
                        break;

                    default:
                        break;
                }
            }
            // 2700
            else if (instrumentType == Types.InstrumentTypeOf26002700.Instrument2700)
            {
                if (value < 0)
                {
                    value = 0;
                }

                double max = Double.MaxValue;
                switch (commandType)
                {
                    case 1:
                        max = 250.0d;
                        if (value > max)
                        {
                            value = max;
                        }
                        // Formats with one decimal in the current culture; e.g. 275 for type 1 is
                        // clamped to "250.0". Types 2, 3 and 4 clamp to 300, 990 and 60.
                        returnString = value.ToString("F1");
                        break;

                    case 2:
                        max = 300.0d;
                        if (value > max)
                        {
                            value = max;
                        }
                        returnString = value.ToString("F1");
                        break;

                    case 3:
                        max = 990.0d;
                        if (value > max)
                        {
                            value = max;
                        }
                        returnString = value.ToString("F1");
                        break;

                    case 4:
                        max = 60.0d;
                        if (value > max)
                        {
                            value = max;
                        }
                        returnString = value.ToString("F1");
                        break;
                }
            }

            return returnString;
        }


    }
}
