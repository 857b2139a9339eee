using System;
using System.ComponentModel.DataAnnotations;
using System.Globalization;
using System.IO.Ports;
using System.Text;
using static WelmeTia.Devices.Types;
using WelmeTia.Utilities;

namespace WelmeTia.Devices.DataFrame
{
    /// <summary>
    /// Base class for parsing of return commands sent by 2600 and 2700 device instruments.
    /// 
    /// Usage:
    /// 
    /// 1.  Construct the object with the text content returned by 
    ///     the instrument (a string or a byte array).
    ///     
    /// 2.  Retrieve members of the object, which can be divided into 
    ///     the following categories:
    ///     
    ///     1)  Information member (read-only), be the raw information of the 
    ///         instrument, such as vendor, version, serial number, etc. 
    ///         Such information is generally not changed by the user.
    ///     
    ///     2)  Configuration member (readable and writable), is the current 
    ///         working status of the instrument, the general user can change 
    ///         this state, can be returned by the device instrument; this 
    ///         configuration state and the device may be completely different
    ///         
    ///         For example: In RC mode, "Pump RPM" once set, actual instrument 
    ///         motor speed will not change immediately, the need to continue 
    ///         to send instructions to set the alternate to the closest state 
    ///         of the actual device, the parameters in this closest state 
    ///         is the configuration parameters.
    ///     
    ///     3)  Other Members: Mostly temporary values set by the user, 
    ///         which does not affect the actual status of the unit or the 
    ///         next command inquiry
    /// 
    /// Notice:
    ///  
    /// <para>
    /// 0. The default value of the member variable must be the 
    /// same as the content returned by the device when the device is 
    /// first powered on. Otherwise, when the member variable is checked 
    /// as valid by the receiving object, which may lead to unexpected results 
    /// because the default value is abnormal.
    /// </para>
    /// 
    /// <para>
    /// 1. Constructor puts the substring of the instrument response split 
    /// by commas into ResponseParameters, subclasses only need 
    /// to return to their responses such as parsing.
    /// </para>
    /// 
    /// <para>
    /// 2. Member import and export of the way: In order to make most of 
    /// the code as simple as possible, it is impossible to export directly 
    /// when parsing the result text of the device instrument - because in 
    /// some cases the result text of the device, instrument will be partially 
    /// or individually incorrect. Or only part of the unit instrument to 
    /// return to the configuration, such as the barometric pressure is invalid, 
    /// the current corrected flow value display password is also invalid. 
    /// In this case, if you simply export the members when parsing, the 
    /// partial success will break the original final 
    /// states. Therefore, the forward function of the sub-parse generally 
    /// does not export the members in place. The derived class uses the 
    /// deep copy method to export all the members. However, the constructor 
    /// must assign some readable but unwriteable members.
    /// </para>
    /// </summary>
    public abstract class StatusReturn : ICloneable
    {
        /// <summary>
        /// PWM Maximum Level.
        /// </summary>
        public const int MaxPWMLevel = 254;

        /// <summary>
        /// Serial port have flow control - 1, yes.
        /// </summary>
        public const string SerialPortHasFlowControl = "1";

        /// <summary>
        /// Serial port NOT have flow control - 0, no.
        /// </summary>
        public const string SerialPortNoFlowControl = "0";

        #region Raw Information (readonly) properties.

        /// <summary>
        /// The parameters field of the response content returned by the device 
        /// instrument to this instruction itself.
        /// 
        /// DO NOT use directly if there is no need to force, or replace it with some 
        /// parameterized values or devices.
        /// 
        /// For those values contained in the response content returned by the device itself, 
        /// it is intended for Parse () to read to, (but the variables are not intended to be 
        /// re-accessed) wherever they are present. The derived class (all types) inherits its 
        /// functionality and allows it to serve as a response to the initial value of the field.
        /// </summary>
        protected string[] ResponseParameters { get; private set; } = new string[1] { " " };

        /// <summary>
        /// Every instance must go through a constructor that parses a response.
        /// </summary>
        private StatusReturn() { }

        /// <summary>
        /// Indicates whether the returned content can be written back to the device.
        /// </summary>
        [Editable(false)]
        protected bool Writable { get; init; } = false;

        /// <summary>
        /// Whether the class content has been successfully read from the instrument.
        /// </summary>
        [Editable(false)]
        protected bool _IsValid { get; private set; } = false;

        /// <summary>
        /// The instrument model this status command applies to.
        /// </summary>
        [Editable(false)]
        protected InstrumentTypeOf26002700 InstrumentType { get; init; }

        #endregion

        #region raw information (readable) methods.

        /// <summary>
        /// Indicates whether the content was successfully read from the device.
        /// </summary>
        /// <returns>yes/no</returns>
        public bool IsValid() => _IsValid;

        #endregion

        #region raw information (readable) methods.

        /// <summary>
        /// String representation of the log or various. Not yet implemented.
        /// </summary>
        /// <returns></returns>
        public override string ToString() => string.Empty;

        #endregion

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected abstract bool Parse();

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings.</returns>
        public abstract string[] GetParameterValues();

        /// <summary>
        /// Cloning method of a deep copy to generate peer objects.
        /// </summary>
        public virtual object Clone()
        {
            // MemberwiseClone is shallow. The clone shares the same ResponseParameters array; only
            // value-type and string members are independent copies.
            return MemberwiseClone();
        }

        #endregion

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="responseBody"></param>
        /// <param name="writable">Indicates the writable nature of the received content.</param>
        /// <param name="instrumentType">The instrument model the command applies to.</param>
        public StatusReturn(byte[] responseBody, bool writable, InstrumentTypeOf26002700 instrumentType)
        {
            // ASCII decoding turns any byte above 0x7F into '?', so non-ASCII replies never parse
            // as numbers.
            InnerParse(Encoding.ASCII.GetString(responseBody));
            // These are assigned after InnerParse, so Parse still sees Writable as false and
            // InstrumentType as its default. Derived field initializers have already run, which is
            // why the declared defaults are in place during Parse.
            Writable = writable;
            InstrumentType = instrumentType;
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="responseBody"></param>
        /// <param name="writable">Indicates the writable nature of the received content.</param>
        /// <param name="instrumentType">The instrument model the command applies to.</param>
        public StatusReturn(string responseBody, bool writable, InstrumentTypeOf26002700 instrumentType)
        {
            // A null string throws here, in Split, before Parse runs.
            InnerParse(responseBody);
            Writable = writable;
            InstrumentType = instrumentType;
        }

        private void InnerParse(string responseBody)
        {
            // RemoveEmptyEntries drops empty fields, so "1,,2" gives two entries and shifts every
            // later index. An empty reply gives a zero-length array and fails every length check.
            // Whitespace and line endings stay attached to the fields.
            ResponseParameters = responseBody.Split(
                new string[] { "," },
                StringSplitOptions.RemoveEmptyEntries);

            // Derived Parse runs inside the base constructor, before the derived constructor body
            // runs.
            _IsValid = Parse();
        }

        #region Instructions designed to query or set various types of parameter content.

        #region read-only

        /// <summary>
        /// The maximum capacity of the connected MFC is 500 ml even when used with an MFC 
        /// with a max flow rate of 100 or 200 ml/min.
        /// </summary>
        protected static double MFC_MaxCapacity { get => 500d; }

        #endregion

        /// <summary>
        /// Convert to parity type in serial communication.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        protected static Parity StringToParity(string input)
        {
            // Unknown letters, Mark and Space all fall back to None, so a reply of "M" is written
            // back as "N".
            return input switch
            {
                "N" => Parity.None,
                "E" => Parity.Even,
                "O" => Parity.Odd,
                _ => Parity.None,
            };
        }

        /// <summary>
        /// Convert to string from parity type in serial communication.
        /// </summary>
        /// <param name="parity"></param>
        /// <returns></returns>
        protected static string ParityToString(Parity parity)
        {
            // Mark and Space have no device letter and are sent as "N".
            return parity switch
            {
                Parity.None => "N",
                Parity.Even => "E",
                Parity.Odd => "O",
                _ => "N",
            };
        }

        /// <summary>
        /// Convert to stop bits type in serial communication.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        protected static StopBits StringTpStopBits(string input)
        {
            // Any text other than "1" or "2" falls back to One.
            return input switch
            {
                "1" => StopBits.One,
                "2" => StopBits.Two,
                _ => StopBits.One,
            };
        }

        /// <summary>
        /// Convert to string from stop bits type in serial communication.
        /// </summary>
        /// <param name="stopBits"></param>
        /// <returns></returns>
        protected static string StopBitsToString(StopBits stopBits)
        {
            // Every value other than One, including OnePointFive and None, is written as "2".
            return (stopBits == StopBits.One) ? "1" : "2";
        }

        /// <summary>
        /// Converts the specified double-precision floating-point number to an 
        /// equivalent string representation.
        /// </summary>
        /// <param name="input"></param>
        /// <param name="numberOfDecimalDigits">Defines the precision of the converted value.</param>
        /// <returns></returns>
        protected static string DoubleToString(double input, int numberOfDecimalDigits)
        {
            // Judgment of decimal places.
            if (numberOfDecimalDigits < 0)
                numberOfDecimalDigits = 0;

            // The "F" format uses the invariant culture, so the decimal separator is always a point
            // and the result stays one field. For example, 3.14159 with 2 digits gives "3.14".
            return input.ToString($"F{numberOfDecimalDigits}", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Convert to int from bool.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        protected static string BoolToIntString(bool input) => input ? "1" : "0";

        /// <summary>
        /// Convert to int from boolean.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        protected static int BoolWriteBack(bool input) => input ? 1 : 0;

        /// <summary>
        /// Convert to bool from 1/0.
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        protected static bool IntToBool(int input) => input == 1;

        #endregion
    }
}
