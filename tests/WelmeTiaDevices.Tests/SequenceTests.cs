/*
 * Checks that RunSequence keeps its commands through the ETF, ETFX and script text formats of the
 * 2600 and 2700 instruments, and through merging and updating. Build makes a sequence of one
 * instrument type and adds commands to it. Sequence2600 and Sequence2700 return fixed three-step
 * fixtures, and each call builds a fresh instance, so no test changes another's data. AssertSame
 * compares two sequences step by step on type, value, start and end. AssertScriptRoundTrip writes
 * a script, imports it into an empty sequence, and checks both the steps and the stop time.
 */
using WelmeTia.Devices;
using WelmeTia.Devices.Sequence;
using Xunit;
using T26 = WelmeTia.Devices.Types.Sequence2600CommandType;
using T27 = WelmeTia.Devices.Types.Sequence2700CommandType;

namespace WelmeTiaDevices.Tests
{
    public class SequenceTests
    {
        const Types.InstrumentTypeOf26002700 I2600 = Types.InstrumentTypeOf26002700.Instrument2600;
        const Types.InstrumentTypeOf26002700 I2700 = Types.InstrumentTypeOf26002700.Instrument2700;

        /// <summary>
        /// The three trailing constructor arguments are null. Commands go in one at a time through
        /// AddACommand, so any ordering AddACommand applies also holds here. With no commands this
        /// gives the empty import target the tests read files into.
        /// </summary>
        static RunSequence Build(Types.InstrumentTypeOf26002700 type, params Command[] commands)
        {
            var sequence = new RunSequence(type, null, null, null);
            foreach (var command in commands) sequence.AddACommand(command);
            return sequence;
        }

        /// <summary>
        /// A heater step at raw value 127 from 0 to 10 s, an MFC step at 2048 from 5 to 20 s, and
        /// an AD24Start with no value from 10 to 40 s. The latest end, 40, is the stop time the
        /// script test expects.
        /// </summary>
        static RunSequence Sequence2600() => Build(I2600,
            CommandFactory.Create(I2600, (int)T26.HeaterA, "127", "heat", 0, 10),
            CommandFactory.Create(I2600, (int)T26.MFC, "2048", "", 5, 20),
            CommandFactory.Create(I2600, (int)T26.AD24Start, "", "", 10, 40));

        /// <summary>
        /// The TrapOvenTemp step ends at 60, the latest end time, which both the ETFX test and the
        /// script test expect as SequenceStopTime. The AutoSamplerMove value -2 is checked through
        /// the script text.
        /// </summary>
        static RunSequence Sequence2700() => Build(I2700,
            CommandFactory.Create(I2700, (int)T27.TrapOvenTemp, "150", "", 0, 60),
            CommandFactory.Create(I2700, (int)T27.AutoSamplerMove, "-2", "", 5, 6),
            CommandFactory.Create(I2700, (int)T27.V01, "1", "", 10, 30));

        /// <summary>
        /// Count, type, start and end must match exactly. Values are parsed as doubles, with an
        /// empty value read as 0, so "150" and "150.0" match, and an empty value matches "0".
        /// </summary>
        static void AssertSame(RunSequence expected, RunSequence actual)
        {
            Assert.Equal(expected.Count, actual.Count);
            for (int i = 0; i < expected.Count; i++)
            {
                Assert.Equal(expected[i].SequenceCommandType, actual[i].SequenceCommandType);
                Assert.Equal(double.Parse(expected[i].CommandETFValue == "" ? "0" : expected[i].CommandETFValue),
                    double.Parse(actual[i].CommandETFValue == "" ? "0" : actual[i].CommandETFValue));
                Assert.Equal(expected[i].CommandStartTime, actual[i].CommandStartTime);
                Assert.Equal(expected[i].CommandEndTime, actual[i].CommandEndTime);
            }
        }

        /// <summary>
        /// Returns the script text so callers can look for expected lines in it. stopTime is the
        /// SequenceStopTime the imported copy must report.
        /// </summary>
        static string AssertScriptRoundTrip(RunSequence original, double stopTime)
        {
            var script = original.GenerateScriptFile();
            var imported = Build(original.CurrentInstrumentType);
            Assert.True(imported.ImportScriptFile(script, original.CurrentInstrumentType));
            AssertSame(original, imported);
            Assert.Equal(stopTime, imported.SequenceStopTime);
            return script;
        }

        [Fact]
        public void Sequence2600SurvivesEtfAndScript()
        {
            var etf = Build(I2600);
            // The ETF text comes from one fixture instance and is compared with another, so only
            // what the text carries can make them equal.
            Assert.True(etf.ImportETFFile(Sequence2600().GenerateETFFile()));
            AssertSame(Sequence2600(), etf);

            var script = AssertScriptRoundTrip(Sequence2600(), 40);
            // The script shows the heater's raw 127 as 50 and the MFC's 2048 as 100.0ml/m.
            // AssertSame still passed on the raw values, so the script import must convert them
            // back.
            Assert.Contains("HeaterA From 0 To 10 Value 50", script);
            Assert.Contains("MFC From 5 To 20 Value 100.0ml/m", script);
        }

        [Fact]
        public void Sequence2700SurvivesEtfxAndScript()
        {
            var etfx = Build(I2700);
            Assert.True(etfx.ImportETFXFile(Sequence2700().GenerateETFXFile()));
            AssertSame(Sequence2700(), etfx);
            Assert.Equal(60, etfx.SequenceStopTime);

            // The raw move value -2 is written in the script as the word Sample.
            Assert.Contains("AutoSamplerMove From 5 To 6 Value Sample", AssertScriptRoundTrip(Sequence2700(), 60));
        }

        [Fact]
        public void EtfxKeepsItsNameAndRefusesBrokenFiles()
        {
            var named = Sequence2700();
            named.SequenceName = "Hg run 7";
            var text = named.GenerateETFXFile();
            var back = Build(I2700);
            Assert.True(back.ImportETFXFile(text));
            Assert.Equal("Hg run 7", back.SequenceName);
            // A channel number replaced by text, or the text cut before its last channel= entry,
            // must each make ImportETFXFile return false. Each attempt uses a fresh target.
            Assert.False(Build(I2700).ImportETFXFile(text.Replace("channel=22", "channel=abc")));
            Assert.False(Build(I2700).ImportETFXFile(text.Substring(0, text.LastIndexOf("channel="))));
        }

        [Fact]
        public void ScriptKeepsTheEndOfStepsWithoutValue()
        {
            // One-second steps with no value must keep their end time, and that end is the stop
            // time: 41 for AD24Stop, 6 for AutoSamplerUp.
            AssertScriptRoundTrip(Build(I2600, CommandFactory.Create(I2600, (int)T26.AD24Stop, "", "", 40, 41)), 41);
            AssertScriptRoundTrip(Build(I2700, CommandFactory.Create(I2700, (int)T27.AutoSamplerUp, "", "", 5, 6)), 6);
        }

        [Fact]
        public void StepsOfOneRoundedSecondSortByTypeWhateverTheirExactTimes()
        {
            // V01 is added second and starts earlier, at 2.5 s against 2.6 s, yet it must sort
            // after TrapOvenTemp, so the order is not by exact start time.
            var sequence = Build(I2700, CommandFactory.Create(I2700, (int)T27.TrapOvenTemp, "150", "", 2.6, 60),
                CommandFactory.Create(I2700, (int)T27.V01, "1", "", 2.5, 30));
            Assert.Equal((int)T27.TrapOvenTemp, sequence[0].SequenceCommandType);
            Assert.Equal((int)T27.V01, sequence[1].SequenceCommandType);
        }

        [Fact]
        public void AddASequenceTellsItWorked()
        {
            // The target starts with a V02 step that ends at 500. After AddASequence it must equal
            // the 2700 fixture exactly and stop at 60, so the V02 step does not survive the merge.
            var target = Build(I2700, CommandFactory.Create(I2700, (int)T27.V02, "1", "", 0, 500));
            Assert.True(target.AddASequence(Sequence2700()));
            AssertSame(Sequence2700(), target);
            Assert.Equal(60, target.SequenceStopTime);

            // Index 0 after the merge is the TrapOvenTemp step ending at 60. Ending it at 40 must
            // lower the stop time to 40, which is still above V01's end of 30, so the stop time is
            // recomputed on update.
            Assert.True(target.UpdateACommand(0, CommandFactory.Create(I2700, (int)T27.TrapOvenTemp, "150", "", 0, 40)));
            Assert.Equal(40, target.SequenceStopTime);
        }

        [Fact]
        public void CommandNamesAndDescriptions()
        {
            var move = CommandFactory.Create(I2700, (int)T27.AutoSamplerMove, "0", "", 5, 6);
            // The move step with value 0 is described as the wash station, with its start time
            // only. The heater's 127 is described as 50.0% with its full span.
            Assert.Equal("Autosampler Move Wash Station - (at 5 sec.)", move.GetAutoGeneratedETFCommandDescription(out _, out _));
            var heater = CommandFactory.Create(I2600, (int)T26.HeaterA, "127", "", 0, 10);
            Assert.Equal("Heater A - (at 50.0% from 0 to 10 sec.)", heater.GetAutoGeneratedETFCommandDescription(out var value, out var unit));
            // Done has a friendly name and BeginFlag an empty one. GetCommandTypeByFriendlyName
            // needs only the instrument type set on the command.
            Assert.Equal("Done", new Command { InstrumentType = I2600, SequenceCommandType = (int)T26.Done }.GetFriendlyName());
            Assert.Equal("", new Command { InstrumentType = I2600, SequenceCommandType = (int)T26.BeginFlag }.GetFriendlyName());
            Assert.Equal((int)T27.UserOut5, new Command { InstrumentType = I2700 }.GetCommandTypeByFriendlyName("UserOut 5"));
            // The 2700 fixture's only move step has value -2, and ToSample is expected for
            // argument 1.
            Assert.Equal(Types.AutosampleMoveBehavior.ToSample, Sequence2700().GetAutosampleMoveBehavior(1));
        }
    }
}
