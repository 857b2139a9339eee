/*
 * Groups the messages of one exchange under a shared key, with a slot for each message type;
 * ModbusCommunicationData fills the slots.
 */
using System;

namespace WelmeTia.Modbus
{
    public class ModbusRequestAndResponse: ICloneable
    {
        /// <summary>
        /// ModbusCommunicationData overwrites this with the session key when it creates an entry.
        /// </summary>
        public Guid IndexKey = Guid.NewGuid();
        public ModbusMessage Request = null;
        public ModbusMessage Response = null;
        public ModbusMessage WrongRequest = null;
        public ModbusMessage WrongResponse = null;
        /// <summary>
        /// Deep-clones each filled slot and keeps IndexKey; empty slots stay null.
        /// </summary>
        public object Clone()
        {
            ModbusRequestAndResponse Result = new ModbusRequestAndResponse()
            {
                IndexKey = IndexKey,
                Request = (Request != null) ? (ModbusMessage)Request.Clone() : Request,
                Response = (Response != null) ? (ModbusMessage)Response.Clone() : Response,
                WrongRequest = (WrongRequest != null) ? (ModbusMessage)WrongRequest.Clone() : WrongRequest,
                WrongResponse = (WrongResponse != null) ? (ModbusMessage)WrongResponse.Clone() : WrongResponse,
            };
            return Result;
        }
    }
}
