/*
 * Collects Modbus traffic in two places: a FIFO queue of live messages for a consumer to drain,
 * and a dictionary that groups each request with its response under a shared Guid. EnqueueAMessage
 * feeds both at once, filing the message by its IndexKey and by the MessageType its parse
 * produced. DequeueAMessage drains only the queue and ClearAllCommunicationSessions empties only
 * the dictionary, so the two are not kept in step. Six settings objects, three per side, are fixed
 * at construction; their contents are overwritten by the constructor and the setters.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics.CodeAnalysis;
using WelmeTia.Utilities;

namespace WelmeTia.Modbus
{
    public class ModbusCommunicationData
    {
        /// <summary>
        /// Thread-safe FIFO of messages in arrival order; taking one out leaves its stored session
        /// untouched.
        /// </summary>
        protected readonly ConcurrentQueue<ModbusMessage> LiveModbusMessageQueue = new ConcurrentQueue<ModbusMessage>();
        /// <summary>
        /// Sessions keyed by IndexKey; each entry holds at most one message per slot and is updated
        /// in place as later messages with the same key arrive.
        /// </summary>
        protected readonly ConcurrentDictionary<Guid, ModbusRequestAndResponse> StoredModbusSessions = new ConcurrentDictionary<Guid, ModbusRequestAndResponse>();
        /// <summary>
        /// Counts stored sessions, not queued messages, so draining the queue does not change it.
        /// </summary>
        public int Count {
            get { return StoredModbusSessions.Count; }
        }
        /// <summary>
        /// These six references never change; the constructor and the Set methods copy values into
        /// them, so anyone holding one of these objects sees later updates. Each starts at the
        /// request defaults: zero offsets and BothBigEndian.
        /// </summary>
        public readonly ModbusEndiannessAndAddressOffset SlaveDataBodyEndianness = new ModbusEndiannessAndAddressOffset();
        public readonly ModbusEndiannessAndAddressOffset SlaveDataAddressEndianness = new ModbusEndiannessAndAddressOffset();
        public readonly ModbusEndiannessAndAddressOffset SlaveDataTotalNumberEndianness = new ModbusEndiannessAndAddressOffset();
        public readonly ModbusEndiannessAndAddressOffset MasterDataBodyEndianness = new ModbusEndiannessAndAddressOffset();
        public readonly ModbusEndiannessAndAddressOffset MasterDataAddressEndianness = new ModbusEndiannessAndAddressOffset();
        public readonly ModbusEndiannessAndAddressOffset MasterDataTotalNumberEndianness = new ModbusEndiannessAndAddressOffset();

        public ModbusCommunicationData()
        {
        }
        /// <summary>
        /// A null argument leaves the matching setting at its default instead of failing.
        /// </summary>
        public ModbusCommunicationData(ModbusEndiannessAndAddressOffset slaveDataBodyEndianness, ModbusEndiannessAndAddressOffset masterDataBodyEndianness,
            ModbusEndiannessAndAddressOffset slaveDataAddressEndianness, ModbusEndiannessAndAddressOffset masterDataAddressEndianness,
            ModbusEndiannessAndAddressOffset slaveDataTotalNumberEndianness, ModbusEndiannessAndAddressOffset masterDataTotalNumberEndianness)
        {
            if (slaveDataBodyEndianness != null) { SlaveDataBodyEndianness.CopyFrom(slaveDataBodyEndianness); }
            if (masterDataBodyEndianness != null) { MasterDataBodyEndianness.CopyFrom(masterDataBodyEndianness); }
            if (slaveDataAddressEndianness != null) { SlaveDataAddressEndianness.CopyFrom(slaveDataAddressEndianness); }
            if (masterDataAddressEndianness != null) { MasterDataAddressEndianness.CopyFrom(masterDataAddressEndianness); }
            if (slaveDataTotalNumberEndianness != null) { SlaveDataTotalNumberEndianness.CopyFrom(slaveDataTotalNumberEndianness); }
            if (masterDataTotalNumberEndianness != null) { MasterDataTotalNumberEndianness.CopyFrom(masterDataTotalNumberEndianness); }
        }
        /// <summary>
        /// Files a message under the type ParseMessage gave it, so a request too short to parse
        /// goes to the WrongRequest slot. Requests and wrong requests open a new entry, and if the
        /// key already exists TryAdd returns false, so the new message is dropped and the older
        /// entry stays. Responses and wrong responses join an existing entry or open their own, and
        /// they replace any earlier message in that slot. A null message is ignored.
        /// </summary>
        public void AddToStoredModbusMessages([NotNull] Guid indexKey, ModbusMessage message)
        {
            if (message != null)
            {
                try
                {
                    ModbusRequestAndResponse findRequestAndResponse;
                    if (message.Message.MessageType == ModbusMessage.ModbusMessageType.Request)
                    {
                        findRequestAndResponse = new ModbusRequestAndResponse { IndexKey = indexKey, Request = message };
                        StoredModbusSessions.TryAdd(indexKey, findRequestAndResponse);
                    }
                    else if (message.Message.MessageType == ModbusMessage.ModbusMessageType.Response)
                    {
                        // A response pairs with its request only if its IndexKey was set to the
                        // request's key, because the ModbusMessage constructor gives every message
                        // a fresh Guid.
                        if (StoredModbusSessions.TryGetValue(indexKey, out findRequestAndResponse) && findRequestAndResponse != null)
                        {
                            findRequestAndResponse.Response = message;
                        }
                        else
                        {
                            findRequestAndResponse = new ModbusRequestAndResponse { IndexKey = indexKey, Response = message };
                            StoredModbusSessions.TryAdd(indexKey, findRequestAndResponse);
                        }
                    }
                    else if (message.Message.MessageType == ModbusMessage.ModbusMessageType.WrongRequest)
                    {
                        findRequestAndResponse = new ModbusRequestAndResponse { IndexKey = indexKey, WrongRequest = message };
                        StoredModbusSessions.TryAdd(indexKey, findRequestAndResponse);
                    }
                    else
                    {
                        if (StoredModbusSessions.TryGetValue(indexKey, out findRequestAndResponse) && findRequestAndResponse != null)
                        {
                            findRequestAndResponse.WrongResponse = message;
                        }
                        else
                        {
                            findRequestAndResponse = new ModbusRequestAndResponse { IndexKey = indexKey, WrongResponse = message, };
                            StoredModbusSessions.TryAdd(indexKey, findRequestAndResponse);
                        }
                    }
                }
                catch (OverflowException exc) { DebugTools.HandleException(exc); }
                catch (ArgumentException exc2) { DebugTools.HandleException(exc2); }
            }
        }
        /// <summary>
        /// Enqueue a message for future processing.
        /// </summary>
        /// <param name="message">The message.</param>
        public void EnqueueAMessage(ModbusMessage message)
        {
            // message must not be null: it is queued first and then read for its key.
            LiveModbusMessageQueue.Enqueue(message);
            AddToStoredModbusMessages(message.IndexKey, message);
        }
        /// <summary>
        /// On an empty queue this returns false, and Message receives null, the default that
        /// TryDequeue writes.
        /// </summary>
        public bool DequeueAMessage(ref ModbusMessage Message)
        {
            return LiveModbusMessageQueue.TryDequeue(out Message);
        }
        /// <summary>
        /// Null is ignored and the current values are kept; the settings object is reused, not
        /// replaced.
        /// </summary>
        public void SetSlaveDataBodyEndianness(ModbusEndiannessAndAddressOffset Endianness)
        {
            if (Endianness != null)
                SlaveDataBodyEndianness.CopyFrom(Endianness);
        }
        public void SetSlaveDataAddressEndianness(ModbusEndiannessAndAddressOffset Endianness)
        {
            if (Endianness != null)
                SlaveDataAddressEndianness.CopyFrom(Endianness);
        }
        public void SetSlaveDataTotalNumberEndianness(ModbusEndiannessAndAddressOffset Endianness)
        {
            if (Endianness != null)
                SlaveDataTotalNumberEndianness.CopyFrom(Endianness);
        }
        public void SetMasteDataBodyEndianness(ModbusEndiannessAndAddressOffset Endianness)
        {
            if (Endianness != null)
                MasterDataBodyEndianness.CopyFrom(Endianness);
        }
        public void SetMasteDataAddressEndianness(ModbusEndiannessAndAddressOffset Endianness)
        {
            if (Endianness != null)
                MasterDataAddressEndianness.CopyFrom(Endianness);
        }
        public void SetMasteDataTotalNumberEndianness(ModbusEndiannessAndAddressOffset Endianness)
        {
            if (Endianness != null)
                MasterDataTotalNumberEndianness.CopyFrom(Endianness);
        }
        /// <summary>
        /// Returns the live stored entry, not a copy, so responses that arrive later for the same
        /// key appear in it; returns null for an unknown key.
        /// </summary>
        public ModbusRequestAndResponse PeekMessage(Guid index)
        {
            if (StoredModbusSessions.TryGetValue(index, out ModbusRequestAndResponse messageSession))
                return messageSession;
            return null;
        }
        public void ClearAllCommunicationSessions()
        {
            // The live queue is untouched, so messages queued earlier can still be dequeued.
            StoredModbusSessions.Clear();
        }
    }
}
