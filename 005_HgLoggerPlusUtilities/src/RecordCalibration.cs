/*
 * Holds one calibration record's values as public fields plus a calibration type property, passing
 * the connection name and duplication-check flag straight to the RecordAbstract base constructor.
 */
using System;

namespace HgLoggerPlusUtilities
{
    public class RecordCalibration : RecordAbstract
    {
        public RecordCalibrationType CalibrationType { get; set; }
        public int SampleTime;
        public int BaselineMagnitude;
        public double Volumn;
        public string BlankCorrection;

        /// <summary>
        /// Adds no setup of its own, so every field keeps its default (zero, null or
        /// DateTime.MinValue) until it is assigned.
        /// </summary>
        public RecordCalibration(string connectionName, bool needsDuplicationCheck) : base(connectionName, needsDuplicationCheck)
        {
        }

        /// <summary>
        /// Declared after the constructor but behaves like the fields above it.
        /// </summary>
        public DateTime StartDateTime;

        public override string GenerateInsertSQL()
        {
            throw new NotImplementedException();
        }

        public override string GenerateDuplicationCheckSQL()
        {
            throw new NotImplementedException();
        }

        public override string GenerateJoinRelationCheckSQL()
        {
            throw new NotImplementedException();
        }

        public override string GenerateOriginalTextOutputLine()
        {
            throw new NotImplementedException();
        }

        public override string GenerateOriginalTextOutputHeader()
        {
            throw new NotImplementedException();
        }
    }


}
