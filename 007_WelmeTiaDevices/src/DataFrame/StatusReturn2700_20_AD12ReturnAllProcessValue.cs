/*
 * Parses a 25-field process-value report from the 2700 instrument into public read-only
 * properties. These cover heater temperatures, fan speeds, detector lamp readings, PG1 to PG3
 * pressures, and water-detect and AC voltages. Parse needs exactly 25 fields and reads 19 of them,
 * skipping fields 4, 5, 8, 9, 19 and 24. GetParameterValues returns an empty array.
 */
namespace WelmeTia.Devices.DataFrame
{
    public class StatusReturn2700_20_AD12ReturnAllProcessValue : StatusReturn
    {
        /// <summary>
        /// Every property has a private setter, so only Parse changes it; numeric ones start at 0
        /// and the lamp status at an empty string.
        /// </summary>
        public double TrapHeatrerTemperature { get; private set; } = 0;
        public double GCOvenHeaterTemperature { get; private set; } = 0;
        public double PyroHeaterTemperature { get; private set; } = 0;
        public double HotPlateTemperature { get; private set; } = 0;
        public double CoolingFanSpeed { get; private set; } = 0;
        public double BoosterFanSpeed { get; private set; } = 0;
        public double PMTSignal { get; private set; } = 0;
        public string DetectorLampStatus { get; private set; } = string.Empty;
        public double LampDriveVoltage { get; private set; } = 0;
        public double LampCurrent { get; private set; } = 0;
        public double LampBlockTemperature { get; private set; } = 0;
        public double LampDout { get; private set; } = 0;        
        public double PG1Pressure { get; private set; } = 0;
        public double PG2Pressure { get; private set; } = 0;
        public double PG3Pressure { get; private set; } = 0;
        public double WaterDetectVoltage { get; private set; } = 0;
        public double ACVoltage { get; private set; } = 0;
        public double ColdJunctionTemperature { get; private set; } = 0;
        public double WaterDetectChangeValue { get; private set; } = 0;

        /// <summary>
        /// Both constructors pass false as the second StatusReturn argument, where the 09, 10 and
        /// 12 responses pass true; the two differ only in taking text or bytes.
        /// </summary>
        public StatusReturn2700_20_AD12ReturnAllProcessValue(string resBody) : base(resBody, false, Types.InstrumentTypeOf26002700.Instrument2700) { }
        public StatusReturn2700_20_AD12ReturnAllProcessValue(byte[] resBody) : base(resBody, false, Types.InstrumentTypeOf26002700.Instrument2700) { }

        /// <summary>
        /// Returns false when ResponseParameters is null or its length is not 25, before any
        /// property is touched. The commented layout lists the 25 fields in order.
        /// </summary>
        protected override bool Parse()
        {
            /* Res_AD12_Summary.
              Response parameters
                ASCII - xxxxxxx
                ASCII - xxxxxxxx 
                ASCII - xxxxxxxx
                ASCII - xxxxxxxx
                01
                1
                ASCII - xxxxxxxx
                ASCII - xxxxxxxx
                0
                ASCII - xxxxx.xxx
                ASCII - xxxx.xxx
                ASCII - xxxx.xxx
                ASCII - xx.xx
                ASCII - xxxxxxx
                ASCII - xxxxx.xx
                ASCII - xx.xx
                ASCII - xxx.x
                ASCII - xx.xx
                ASCII - xx.xx
                ASCII - xx.xx 
                ASCII - xxxx.xx
                ASCII - xx.xx
                ASCII - x.xxx
                ASCII - x.xxx
                ASCII - 00.0
            */
            if (ResponseParameters == null || ResponseParameters.Length != 25) return false;

            // Each numeric field goes through TryParse. A field that fails keeps the property's
            // current value, which is 0 unless an earlier Parse set it, and the method still
            // returns true.
            if (double.TryParse(ResponseParameters[0], out double convertDouble))
                TrapHeatrerTemperature = convertDouble;

            if (double.TryParse(ResponseParameters[1], out convertDouble))
                GCOvenHeaterTemperature = convertDouble;

            if (double.TryParse(ResponseParameters[2], out convertDouble))
                PyroHeaterTemperature = convertDouble;

            if (double.TryParse(ResponseParameters[3], out convertDouble))
                HotPlateTemperature = convertDouble;

            // Fields 4 and 5 are skipped, so field 6 is the cooling fan and field 7 the booster
            // fan. Fields 8 and 9 are skipped before PMTSignal at field 10.
            if (double.TryParse(ResponseParameters[6], out convertDouble))
                CoolingFanSpeed = convertDouble;

            if (double.TryParse(ResponseParameters[7], out convertDouble))
                BoosterFanSpeed = convertDouble;

            if (double.TryParse(ResponseParameters[10], out convertDouble))
                PMTSignal = convertDouble;

            // Lamp status is stored as the raw field text with no parsing or trimming, so it keeps
            // any padding the device sends.
            DetectorLampStatus = ResponseParameters[11];

            if (double.TryParse(ResponseParameters[12], out convertDouble))
                LampDriveVoltage = convertDouble;

            if (double.TryParse(ResponseParameters[13], out convertDouble))
                LampCurrent = convertDouble;

            if (double.TryParse(ResponseParameters[14], out convertDouble))
                LampBlockTemperature = convertDouble;

            if (double.TryParse(ResponseParameters[15], out convertDouble))
                LampDout = convertDouble;

            if (double.TryParse(ResponseParameters[16], out convertDouble))
                PG1Pressure = convertDouble;

            if (double.TryParse(ResponseParameters[17], out convertDouble))
                PG2Pressure = convertDouble;

            if (double.TryParse(ResponseParameters[18], out convertDouble))
                PG3Pressure = convertDouble;

            // Field 19 sits between PG3 and the water-detect voltage and is not read; field 24,
            // the last, is not read either.
            if (double.TryParse(ResponseParameters[20], out convertDouble))
                WaterDetectVoltage = convertDouble;

            if (double.TryParse(ResponseParameters[21], out convertDouble))
                ACVoltage = convertDouble;

            if (double.TryParse(ResponseParameters[22], out convertDouble))
                ColdJunctionTemperature = convertDouble;

            if (double.TryParse(ResponseParameters[23], out convertDouble))
                WaterDetectChangeValue = convertDouble;

            return true;
        }

        /// <summary>
        /// Returns an empty array rather than the parsed values, so this type supplies no parameter
        /// strings.
        /// </summary>
        public override string[] GetParameterValues()
        {
            return new string[] {};
        }
    }
}
