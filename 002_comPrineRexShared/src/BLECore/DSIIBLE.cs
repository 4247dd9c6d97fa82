/*
 * Connects to a DSII probe over Bluetooth Low Energy through the IPWorks BLE Bleclient, reads its
 * status and per-channel sensor data, and sends short command frames to it. FindDSIIProbe starts a
 * scan. Client_OnAdvertisement connects to a connectable device that advertises the probe or
 * sensor service and is not yet in the shared BLEFoundIDS, Client_OnConnected records that ID and
 * starts discovery, and Client_OnDiscovered files each recognised characteristic in _discovered.
 * Every later read or write looks up its characteristic by type in that list, and GetData selects
 * a channel, polls for the matching reply and caches the parsed result under _lock. The
 * query-array builders order the cached channels for polling, and GenerateJSON turns the cached
 * probe and channel data into a BLEJson snapshot.
 */
using com.PrineRex.Shared.BLECore;
using com.PrineRex.Shared.Sensors;
using nsoftware.IPWorksBLE;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace com.PrineRex.Shared.BLECore
{
    /// <summary>
    /// Implements IComparable so instances can be ordered by the probe's combined serial number;
    /// see CompareTo.
    /// </summary>
    public class DSIIBLE : IComparable
    {
        /// <summary>
        /// Holds the BLECharacteristic entries added by Client_OnDiscovered; every read and write
        /// helper scans it in order and uses the first entry of the wanted type, and its Count
        /// feeds DiscoveredCharacteristics.
        /// </summary>
        ArrayList _discovered = new ArrayList();
        
        // DSII constants
        public const string BLE_UUID_PROBE_SERVICE      = "5adcfa03-1ae1-4b75-9667-d56bbad13008";
        /// <summary>
        /// Client_OnAdvertisement accepts a device that lists either the probe service or this
        /// sensor service; it lower-cases the advertised list before comparing, so these constants
        /// must stay lower case.
        /// </summary>
        public const string BLE_UUID_SENSOR_SERVICE     = "24cfd5b2-4663-435f-9634-52b08834c61b";
        public const string BLE_UUID_PROBECONTROL_SERVICE = "cb016d8a-3d97-11ec-9bbc-0242ac130002";
        public const string BLE_UUID_DATALOGGER_SERVICE = "92a667c6-b74f-49f3-80e2-9e7fa66b015d";
        /// <summary>
        /// The characteristic UUIDs from here on are compared against the lower-cased discovered
        /// UUID in Client_OnDiscovered, and each maps to one BLECharacteristic.Characteristics
        /// value.
        /// </summary>
        public const string BLE_UUID_PROBE_DATA         = "e0803ded-165e-44e9-9848-9b2c385ba66c";
        public const string BLE_UUID_SENSOR_STRUCTURE = "bcf8341b-ae61-4f9c-a6aa-7107a0694be6";
        public const string BLE_UUID_SENSOR_VALUES    = "70659e6a-e8a4-4ddd-b173-a6bf8781de1d";
        public const string BLE_UUID_SENSOR_STELS     = "6bf1c0ad-588e-45d2-bf24-18b60b955427";
        public const string BLE_UUID_SENSOR_CHANNEL   = "ce16df8f-90cf-405d-b276-2941f5a036aa";
        public const string BLE_UUID_COMMAND_EXECUTE  = "c96dea66-4967-4fed-a49e-82726f2aee70";
        public const string BLE_UUID_COMMAND_RESPONSE = "bc538110-4539-4e37-bc9f-abe6e39a6654";
        public const string BLE_UUID_LOGGER_CONTROL    = "ee22f597-65b5-4c1e-93bd-4c55136bd226";
        public const string BLE_UUID_LOGGER_DATA       = "f3d24294-cfc7-4afd-a1f2-01fbe3eb4238";
        /// <summary>
        /// Number of ChannelDataSet slots; StoreForLater and GetChannelData ignore any channel
        /// outside 0 to 29.
        /// </summary>
        public const int MAXBLECHANNELS = 30;
        /// <summary>
        /// Every command frame has exactly this length: two ID bytes, the command byte, then
        /// payload and zero padding.
        /// </summary>
        public const int BLE_SIZE_COMMAND_EXECUTE = 15;
        /// <summary>
        /// LookForCommandResponse copies response data only when the count byte is from 1 to this
        /// value.
        /// </summary>
        public const int BLE_SIZE_COMMAND_RESPONSE = 15;
        /// <summary>
        /// A logger command frame holds the command, its ID and an index, one byte each.
        /// </summary>
        public const int BLE_SIZE_LOGGER_COMMAND = 3;
        /// <summary>
        /// GetLoggerData accepts only replies of exactly this length; WriteChannelInt also uses it
        /// as the exclusive upper bound of its 30 to 39 channel range.
        /// </summary>
        public const int BLE_SIZE_LOGGER_DATA = 40;
        /// <summary>
        /// GenerateJSON returns null until this is true, and clears it when the probe reports zero
        /// sensors.
        /// </summary>
        public bool StructuredDiscovered { get; set; }
        public int NumberOfSensors { get; set; }
        /// <summary>
        /// Starts as (0, 0); GetData replaces it from the first status reply while IsValid reports
        /// false.
        /// </summary>
        public ProbeSerialNumber SerialNumber { get; set; }

        /// <summary>
        /// Holds the ID of the most recent numbered command; LookForCommandResponse accepts a
        /// response only when its first two bytes equal this value.
        /// </summary>
        private ushort _commandID;
        /// <summary>
        /// Starts at 32, so the first GetNextLoggerControlID call returns 33.
        /// </summary>
        byte _LoggerControlID = 32;
        /// <summary>
        /// Increments before returning, so the returned ID is also the one LookForCommandResponse
        /// matches next. Above 32768 the ID restarts at 1, for example 32768 then 1; a random start
        /// above 32768 therefore drops to 1 on the first call, while a start of 65535 wraps through
        /// the ushort to 0, which is returned.
        /// </summary>
        protected ushort GetNextCommandID()
        {
            _commandID++;
            if (_commandID > 32768)
            {
                _commandID = 1;
            }
            return _commandID;
        }
        /// <summary>
        /// Advances through 33 to 127; the step after 127 gives 128, which resets to 32 and returns
        /// 32, so the cycle is 32 to 127.
        /// </summary>
        public byte GetNextLoggerControlID()
        {
            _LoggerControlID++;
            if (_LoggerControlID > 127)
            {
                _LoggerControlID = 32;
            }
            return _LoggerControlID;
        }
        /// <summary>
        /// Returns the last logger ID handed out without advancing it.
        /// </summary>
        public byte GetCurrentLoggerControlID()
        {
            return _LoggerControlID;
        }

        /// <summary>
        /// Counts consecutive null or failed reads in GetDataBytes; a successful read resets it to
        /// 0, and once it is above 15 the connection is dropped.
        /// </summary>
        int _connectFailCount = 0;
        /// <summary>
        /// Returns -1 while not connected, otherwise the number of filed characteristics,
        /// duplicates included.
        /// </summary>
        public int DiscoveredCharacteristics
        { get {
                if (!_isconnected) return -1;
                return _discovered.Count;
            }
        }
        /// <summary>
        /// Requires at least five filed characteristics; because the count is -1 while
        /// disconnected, this is false then as well.
        /// </summary>
        public bool HasDiscoveredDSIIProbe
        {
            get
            {
                return (DiscoveredCharacteristics >= 5);
            }
        }

        /// <summary>
        /// Set true in Client_OnConnected after Discover returns, and false on disconnect, in
        /// ShutDown, and after repeated read failures in GetDataBytes.
        /// </summary>
        bool _isconnected = false;
        /// <summary>
        /// Set by FindDSIIProbe so a second call does not start another scan; Client_OnConnected
        /// clears it when connecting fails.
        /// </summary>
        public bool IsDiscoverable { get; set; }
        public bool IsConnected { get { return _isconnected; } }
        bool _buttonpush = false;
        /// <summary>
        /// Reading is destructive: it returns the flag that a SensorValues reply with bit 0x80 set
        /// and then clears it, so only the first read after a press sees true.
        /// </summary>
        public bool IsButtonPushed { get {
                bool ret = _buttonpush;
                _buttonpush = false;
                return ret;
            } }
        /// <summary>
        /// IsDeadConnection and CleanUpRequested are set inside this class on a failed connection
        /// or too many failed reads, and ShutDown also sets CleanUpRequested; nothing in this class
        /// clears them.
        /// </summary>
        public bool IsDeadConnection {get;set;}
        public bool CleanUpRequested { get; set; }

        /// <summary>
        /// Null until FindDSIIProbe creates it; StopSearching and ShutDown return early while it is
        /// null.
        /// </summary>
        Bleclient client;
        /// <summary>
        /// Server ID of the device most recently chosen in Client_OnAdvertisement.
        /// </summary>
        public string FoundServerID { get { return _foundServerID; } }

        /// <summary>
        /// Expected reply lengths: 10 bytes for probe status, 9 for sensor structure, 5 for a
        /// sensor value; STEL replies are checked against SENSORVALUEBYTELEN + 1, which is 6.
        /// </summary>
        private int PROBESTATUSBYTELEN = 10;
        private int SENSORDATABYTELEN = 9;
        private int SENSORVALUEBYTELEN = 5;

        /// <summary>
        /// The BLEFoundIDS object is kept and consulted in Client_OnAdvertisement, so a device
        /// whose ID it already holds is not connected to again; passing one object to several
        /// instances makes each skip devices the others have taken. The random command ID start is
        /// truncated to 16 bits by the cast.
        /// </summary>
        public DSIIBLE(ref BLEFoundIDS found)
        {
            StructuredDiscovered = false;
            NumberOfSensors = -1;
            _foundids = found;
            IsDiscoverable = false;
            IsDeadConnection = false;
            CleanUpRequested = false;
            SerialNumber = new ProbeSerialNumber(0, 0);
            Random random = new Random();
            _commandID = (ushort) random.Next();
        }

        /// <summary>
        /// Builds a polling order of cached channel indices once, interleaving CO2 and PID channels
        /// with EC and other sensor channels in rounds of four, and caches it in
        /// _TheChannelQueryArray. Later calls return that cached array even if ChannelDataSet has
        /// changed since.
        /// </summary>
        public int[] CreateChannelQueryArray()
        {
            if (_TheChannelQueryArray != null) return _TheChannelQueryArray;

            List<Int64> CO2Channels = new List<Int64>();
            List<Int64> ECChannels = new List<Int64>();
            List<Int64> SensorChannels = new List<Int64>();
            for (int ii = 0; ii < ChannelDataSet.Length; ii++)
            {
                if (ChannelDataSet[ii] != null)
                {
                    long gwsn = ChannelDataSet[ii].GWSerialNum;
                    int sensor = ChannelDataSet[ii].Sensor;
                    // Channels are keyed by gateway serial times sensor code, for example 1000 × 3
                    // gives 3000; two channels with equal products share a key.
                    Int64 serialchannel = gwsn * sensor;

                    // CO2 and PID channels share one list, EC channels have their own, and every
                    // other sensor goes into the third list.
                    if (Sensors.Sensors.IsCO2(sensor) || Sensors.Sensors.IsPID(sensor))
                    {
                        CO2Channels.Add(serialchannel);
                    }
                    else if (Sensors.Sensors.IsEC(sensor))
                    {
                        ECChannels.Add(serialchannel);
                    }
                    else
                    {
                        SensorChannels.Add(serialchannel);
                    }
                }
            }
            int sscount = 0;
            int co2count = 0;
            int eccount = 0;
            List<Int64> ChannelQuery = new List<long>();
            bool finished1 = false;     // CO2 complete
            bool finished2a = false;    // sensors complete
            bool finished2b = false;    // EC complete

            // Each pass adds one CO2 key, then, while the length is not a multiple of four, a
            // second CO2 key, one EC key and one other key. A cursor that runs past its list marks
            // that category finished and restarts at 0, so finished categories keep repeating
            // until the last one ends. With CO2 keys A and B, EC key E and sensor keys S1 to S3
            // the order is A B E S1 A B S2 A B E S3 A B.
            while (true)
            {
                Int64 CO2 = -1;
                Int64 SensorChannel = -1;
                Int64 EC = -1;
                if (CO2Channels.Count > 0)
                {
                    if (co2count >= CO2Channels.Count)
                    {
                        co2count = 0;
                        finished1 = true;
                    }
                    else
                        CO2 = CO2Channels[co2count++];

                    if (CO2 >= 0)
                        ChannelQuery.Add(CO2);
                }
                else
                {
                    finished1 = true;
                }
                // A pass that leaves the length on a multiple of four skips the EC and sensor
                // steps and goes straight to the finish check.
                if (ChannelQuery.Count % 4 != 0)
                {
                    // The second CO2 key is taken only when there are at least two CO2 or PID
                    // channels.
                    if (CO2Channels.Count > 1)
                    {
                        CO2 = -1;
                        if (co2count >= CO2Channels.Count)
                        {
                            co2count = 0;
                            finished1 = true;
                        }
                        else
                            CO2 = CO2Channels[co2count++];

                        if (CO2 >= 0)
                            ChannelQuery.Add(CO2);
                    }
                    if (ChannelQuery.Count % 4 != 0)
                    {
                        if (ECChannels.Count > 0)
                        {
                            if (eccount >= ECChannels.Count)
                            {
                                eccount = 0;
                                finished2b = true;
                            }
                            else
                                EC = ECChannels[eccount++];

                            if (EC >= 0)
                                ChannelQuery.Add(EC);
                        }
                        else
                        {
                            finished2b = true;
                        }
                        if (ChannelQuery.Count % 4 != 0)
                        {
                            if (SensorChannels.Count > 0)
                            {
                                if (sscount >= SensorChannels.Count)
                                {
                                    sscount = 0;
                                    finished2a = true;
                                }
                                else
                                    SensorChannel = SensorChannels[sscount++];

                                if (SensorChannel >= 0)
                                    ChannelQuery.Add(SensorChannel);
                            }
                            else
                            {
                                finished2a = true;
                            }
                            // With no other sensors, finished2a is set at once, so this loop
                            // ends when the other categories are finished.
                            if (!finished1 || !finished2a || !finished2b)
                                continue;
                        }
                    }
                }
                // The loop ends only on a pass where all three categories have reached their end.
                if (finished1 && finished2a && finished2b)
                    break;
            }
            // Maps each key back to slot indices by scanning every slot; a key shared by several
            // slots adds each of them, and repeated keys repeat their indices.
            List<int> ThePQArray = new List<int>();
            for (int ii = 0; ii < ChannelQuery.Count; ii++)
            {
                for (int jj = 0; jj < ChannelDataSet.Length; jj++)
                {
                    if (ChannelDataSet[jj] != null)
                    {
                        long gwsn = ChannelDataSet[jj].GWSerialNum;
                        int sensor = ChannelDataSet[jj].Sensor;
                        Int64 serialchannel = gwsn * sensor;

                        if (serialchannel == ChannelQuery[ii])
                        {
                            ThePQArray.Add(jj);
                        }
                    }
                }

            }
            _TheChannelQueryArray = ThePQArray.ToArray();
            return _TheChannelQueryArray;
        }

        /// <summary>
        /// Fallback order listing every filled slot once in ascending order, so filled slots 0, 1
        /// and 3 give {0, 1, 3}. It shares the _TheChannelQueryArray cache, so whichever builder
        /// runs first fixes the order returned by all three.
        /// </summary>
        public int[] CreateChannelQueryArrayStraight()
        {
            if (_TheChannelQueryArray != null) return _TheChannelQueryArray;

            List<int> ThePQArray = new List<int>();
            for (int ii = 0; ii < ChannelDataSet.Length; ii++)
            {

                if (ChannelDataSet[ii] != null)
                {
                    ThePQArray.Add(ii);
                }

            }
            _TheChannelQueryArray = ThePQArray.ToArray();
            return _TheChannelQueryArray;
        }

        /// <summary>
        /// Same interleaving as CreateChannelQueryArray, with a pass limit: once escapecounter
        /// passes 500 the loop stops and the straight ascending order is used instead.
        /// </summary>
        public int[] CreateChannelQueryArrayV2()
        {
            if (_TheChannelQueryArray != null) return _TheChannelQueryArray;

            List<Int64> CO2Channels = new List<Int64>();
            List<Int64> ECChannels = new List<Int64>();
            List<Int64> SensorChannels = new List<Int64>();

            // sort by type
            for (int ii = 0; ii < ChannelDataSet.Length; ii++)
            {
                if (ChannelDataSet[ii] != null)
                {
                    long gwsn = ChannelDataSet[ii].GWSerialNum;
                    int sensor = ChannelDataSet[ii].Sensor;
                    Int64 serialchannel = gwsn * sensor;

                    if (Sensors.Sensors.IsCO2(sensor) || Sensors.Sensors.IsPID(sensor))
                    {
                        CO2Channels.Add(serialchannel);
                    }
                    else if (Sensors.Sensors.IsEC(sensor))
                    {
                        ECChannels.Add(serialchannel);
                    }
                    else
                    {
                        SensorChannels.Add(serialchannel);
                    }
                }
            }
            int sscount = 0;
            int co2count = 0;
            int eccount = 0;
            List<Int64> ChannelQuery = new List<long>();
            // Only ever 4 in this method, so the greater-than-three test below always passes and
            // the rounds stay groups of four.
            int numfourchannels = 4;
            bool finished1 = false;   // done all of the CO2 channels
            bool finished2a = false;  // done all of the sensor channels
            bool finished2b = false;  // done all of the EC channels

            // Can rise twice in one pass, once after the sensor step and once at the finish check.
            int escapecounter = 0;

            while (true)
            {
                Int64 CO2 = -1;
                Int64 SensorChannel = -1;
                Int64 EC = -1;
                if (CO2Channels.Count > 0)
                {
                    if (co2count >= CO2Channels.Count)
                    {
                        co2count = 0;
                        finished1 = true;
                    }
                    else
                        CO2 = CO2Channels[co2count++];

                    if(CO2 >= 0)
                        ChannelQuery.Add(CO2);
                }
                else
                {
                    finished1 = true;
                }

                if (ChannelQuery.Count % numfourchannels != 0)
                {
                    if (numfourchannels > 3)
                    {
                        if (CO2Channels.Count > 1)
                        {
                            CO2 = -1;
                            if (co2count >= CO2Channels.Count)
                            {
                                co2count = 0;
                                finished1 = true;
                            }
                            else
                                CO2 = CO2Channels[co2count++];

                            if (CO2 >= 0)
                                ChannelQuery.Add(CO2);
                        }
                    }

                    if (ChannelQuery.Count % numfourchannels != 0)
                    {
                        if (ECChannels.Count > 0)
                        {
                            if (eccount >= ECChannels.Count)
                            {
                                eccount = 0;
                                finished2b = true;
                            }
                            else
                                EC = ECChannels[eccount++];

                            if (EC >= 0)
                                ChannelQuery.Add(EC);
                        }
                        else
                        {
                            finished2b = true;
                        }
                        if (ChannelQuery.Count % numfourchannels != 0)
                        {
                            // Here an empty sensor list never sets finished2a, so a channel set
                            // with no other sensors runs until escapecounter passes 500 and then
                            // takes the straight order.
                            if (SensorChannels.Count > 0)
                            {
                                if (sscount >= SensorChannels.Count)
                                {
                                    sscount = 0;
                                    finished2a = true;
                                }
                                else
                                    SensorChannel = SensorChannels[sscount++];

                                if (SensorChannel >= 0)
                                    ChannelQuery.Add(SensorChannel);
                            }
                            // While the limit is not reached, unfinished categories start a new
                            // pass at once, skipping the second increment at the loop end.
                            if (++escapecounter <= 500)
                            {
                                if (!finished1 || !finished2a || !finished2b)
                                    continue;
                            }
                        }
                    }
                }
                // && binds tighter than ||, so this is the limit test or all three categories
                // finished.
                if (++escapecounter > 500 || finished1 && finished2a && finished2b)
                {
                    break;
                }
            }
            // CreateChannelQueryArrayStraight still finds the cache empty here, so it builds the
            // ascending order and stores it.
            if (escapecounter > 500)
            {
                // we have stuck on something, escape to straight channel queries (vs PQ)
                _TheChannelQueryArray = CreateChannelQueryArrayStraight();
                return _TheChannelQueryArray;
            }

            // convert back to array
            List<int> ThePQArray = new List<int>();
            // Same key-to-slot mapping as in CreateChannelQueryArray.
            for (int ii = 0; ii < ChannelQuery.Count; ii++)
            {
                for (int jj = 0; jj < ChannelDataSet.Length; jj++)
                {
                    if (ChannelDataSet[jj] != null)
                    {
                        long gwsn = ChannelDataSet[jj].GWSerialNum;
                        int sensor = ChannelDataSet[jj].Sensor;
                        Int64 serialchannel = gwsn * sensor;

                        if (serialchannel == ChannelQuery[ii])
                        {
                            ThePQArray.Add(jj);
                        }
                    }
                }

            }
            _TheChannelQueryArray = ThePQArray.ToArray();
            return _TheChannelQueryArray;
        }


        /// <summary>
        /// Orders by prefix × 10000 + postfix, so prefix 3 with postfix 1234 gives 31234. An
        /// instance without a status reply counts as 0, and so does a null argument. Any exception,
        /// such as an argument that is not a DSIIBLE, is swallowed and the two are reported equal.
        /// </summary>
        public int CompareTo(object x)
        {
            try
            {
                Int64 SerialNum1 = 0;
                Int64 SerialNum1overall = 0;
                if (ProbeDataSet != null)
                {
                    Int64 tmp = ((Int64)ProbeDataSet.ProbeSerialPrefix) * 10000;
                    SerialNum1 = ProbeDataSet.ProbeSerialPostFix;
                    SerialNum1overall = tmp + SerialNum1;
                }
                Int64 SerialNum2 = 0;
                Int64 SerialNum2overall = 0;
                if (x != null)
                {
                    DSIIBLE o = (DSIIBLE)x;
                    if (o.ProbeDataSet != null)
                    {
                        Int64 tmp2 = ((Int64)o.ProbeDataSet.ProbeSerialPrefix) * 10000;
                        SerialNum2 = o.ProbeDataSet.ProbeSerialPostFix;
                        SerialNum2overall = tmp2 + SerialNum2;
                    }
                }
                if (SerialNum1overall < SerialNum2overall)
                {
                    return -1;
                }
                else if (SerialNum1overall > SerialNum2overall)
                {
                    return +1;
                }
                return 0;

            }
            catch
            { }
            return 0;
        }


        /// <summary>
        /// Guards ProbeDataSet and the ChannelDataSet slots between GetData, which writes them, and
        /// GetChannelData and GenerateJSON, which read them.
        /// </summary>
        readonly object _lock = new object();
        /// <summary>
        /// Latest probe status; null until GetData reads the first ProbeStatus reply.
        /// </summary>
        BLEDataSet ProbeDataSet;
        /// <summary>
        /// Indexed by channel number; FindDSIIProbe empties every slot before it scans.
        /// </summary>
        BLEDataSet[] ChannelDataSet = new BLEDataSet[MAXBLECHANNELS];
        /// <summary>
        /// Shared cache for all three query-array builders; nothing in this class resets it.
        /// </summary>
        int[] _TheChannelQueryArray;
        private string _serverID = "";
        private string _foundServerID = "";
        /// <summary>
        /// Shared list of already-taken server IDs, given to the constructor.
        /// </summary>
        private BLEFoundIDS _foundids;

        /// <summary>
        /// Returns at once when a scan has already been started. Otherwise it empties the channel
        /// cache, creates a new client, attaches the event handlers before scanning begins, and
        /// starts active scanning; devices are then chosen by service in Client_OnAdvertisement.
        /// </summary>
        public void FindDSIIProbe()
        {
            if (IsDiscoverable) return;

            for (int ii = 0; ii < MAXBLECHANNELS; ii++)
                ChannelDataSet[ii] = null;

            client = new Bleclient();
            client.RuntimeLicense = "YOUR_RUNTIME_LICENSE";
            client.Config("LogLevel=3");
            client.OnAdvertisement += Client_OnAdvertisement;
            client.OnConnected += Client_OnConnected;
            client.OnDiscovered += Client_OnDiscovered;
            client.OnDisconnected += Client_OnDisconnected;
            client.OnError += Client_OnError;
            client.OnLog += Client_OnLog;
            client.OnWriteResponse += Client_OnWriteResponse;
            IsDiscoverable = true;
            client.ActiveScanning = true;
            client.StartScanning("");
        }

        /// <summary>
        /// Collects library log messages and error lines, each ending in CRLF.
        /// </summary>
        string Log = "";


        private void Client_OnWriteResponse(object sender, BleclientWriteResponseEventArgs e)
        {
        }

        private void Client_OnLog(object sender, BleclientLogEventArgs e)
        {
            Log += e.Message.ToString();
            Log += "\r\n";
        }

        /// <summary>
        /// Errors are appended with an ERROR prefix, the code and the description.
        /// </summary>
        private void Client_OnError(object sender, BleclientErrorEventArgs e)
        {
            Log = Log + "ERROR:" + e.ErrorCode.ToString() + " " + e.Description.ToString();
            Log += "\r\n";
        }

        /// <summary>
        /// Clears only the connection flag; filed characteristics and cached data stay in place.
        /// </summary>
        private void Client_OnDisconnected(object sender, BleclientDisconnectedEventArgs e)
        {
            _isconnected = false;
        }

        /// <summary>
        /// Any exception from stopping the scan is swallowed.
        /// </summary>
        public void StopSearching()
        {
            try
            {
                if (client == null) return;
                client.StopScanning();
            }
            catch { };
        }

        /// <summary>
        /// Disconnects only if connected, stops scanning and sets CleanUpRequested; exceptions are
        /// swallowed, so the later steps are skipped if an earlier one throws.
        /// </summary>
        public void ShutDown()
        {
            try
            {
                if (client == null) return;
                if (_isconnected) client.Disconnect();
                _isconnected = false;
                client.StopScanning();
                CleanUpRequested = true;
            }
            catch { };
        }

        /// <summary>
        /// Only status 0 counts as a successful connection; any other status leaves all flags as
        /// they are. The ID is added to the shared BLEFoundIDS before discovery so later
        /// advertisements from the same device are skipped. _isconnected is set only after Discover
        /// returns; if anything throws, the instance is marked dead, asks for cleanup and becomes
        /// discoverable again.
        /// </summary>
        private void Client_OnConnected(object sender, BleclientConnectedEventArgs e)
        {
            if (e.StatusCode == 0)
            {
                try
                {
                    // The connected ID comes from _foundServerID, set in Client_OnAdvertisement
                    // just before Connect was called.
                    _serverID = _foundServerID;
                    _foundids.AddID(_foundServerID);
                    if (client != null)
                    {
                        client.Timeout = 100;
                        client.Discover("", "", true, "");
                        _isconnected = true;
                    }
                }
                catch (Exception)
                {
                    IsDeadConnection = true;
                    CleanUpRequested = true;
                    IsDiscoverable = false;
                }
            }
        }

        /// <summary>
        /// Matches the probe or sensor service anywhere in the lower-cased advertised UUID list. It
        /// connects only to a connectable device, only while this instance has a client and is not
        /// connected, and only if the shared list does not hold the device's ID yet.
        /// </summary>
        private void Client_OnAdvertisement(object sender, BleclientAdvertisementEventArgs e)
        {
            if (e.ServiceUuids.ToLower().Contains(BLE_UUID_PROBE_SERVICE) ||
                e.ServiceUuids.ToLower().CompareTo(BLE_UUID_PROBE_SERVICE) == 0 ||
                e.ServiceUuids.ToLower().Contains(BLE_UUID_SENSOR_SERVICE) ||
                e.ServiceUuids.ToLower().CompareTo(BLE_UUID_SENSOR_SERVICE) == 0)
            {
                if (e.IsConnectable && client != null && !_isconnected && !_foundids.IsFound(e.ServerId))
                {
                    _foundServerID = e.ServerId;
                    client.Connect(e.ServerId);
                }
            }
        }

        /// <summary>
        /// Compares each discovered UUID, lower-cased, with the characteristic constants; anything
        /// else is ignored. Matches are appended without checking for duplicates, so a repeated
        /// discovery adds another entry that counts toward the five-characteristic threshold, while
        /// lookups still use the first entry of a type.
        /// </summary>
        private void Client_OnDiscovered(object sender, BleclientDiscoveredEventArgs e)
        {
            BLECharacteristic.Characteristics target = BLECharacteristic.Characteristics.None;

            if (e.Uuid.ToLower().CompareTo(BLE_UUID_PROBE_DATA) == 0)
            {
                target = BLECharacteristic.Characteristics.ProbeStatus;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_SENSOR_CHANNEL) == 0)
            {
                target = BLECharacteristic.Characteristics.Channel;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_SENSOR_STRUCTURE) == 0)
            {
                target = BLECharacteristic.Characteristics.SensorStructure;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_SENSOR_VALUES) == 0)
            {
                target = BLECharacteristic.Characteristics.SensorValues;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_SENSOR_STELS) == 0)
            {
                target = BLECharacteristic.Characteristics.SensorSTELs;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_COMMAND_EXECUTE) == 0)
            {
                target = BLECharacteristic.Characteristics.CommandExecute;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_COMMAND_RESPONSE) == 0)
            {
                target = BLECharacteristic.Characteristics.CommandResponse;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_LOGGER_CONTROL) == 0)
            {
                target = BLECharacteristic.Characteristics.LoggerControl;
            }
            if (e.Uuid.ToLower().CompareTo(BLE_UUID_LOGGER_DATA) == 0)
            {
                target = BLECharacteristic.Characteristics.LoggerData;
            }

            if (target != BLECharacteristic.Characteristics.None)
            {
                BLECharacteristic f = new BLECharacteristic();
                f.Type = target;
                f.CharacteristicID = e.CharacteristicId;
                f.ServiceID = e.ServiceId;
                f.DescriptorID = e.DescriptorId;
                f.Description = e.Description;
                _discovered.Add(f);
            }
        }

        /// <summary>
        /// Reads the first filed characteristic of the given type through ReadValue. A non-null
        /// result resets the fail count and is returned. A null result or an exception adds one to
        /// the count and moves on to any later entry of the same type. A type that was never
        /// discovered returns null without counting. Once the count is above 15 when the method
        /// gives up, it disconnects and marks the connection dead.
        /// </summary>
        private byte[] GetDataBytes(BLECharacteristic.Characteristics target)
        {
            try
            {
                for (int counter = 0; counter < _discovered.Count; counter++)
                {
                    BLECharacteristic chr = (BLECharacteristic)_discovered[counter];
                    if (chr.Type == target)
                    {
                        try
                        {
                            byte[] data = client.ReadValue(chr.ServiceID, chr.CharacteristicID, chr.DescriptorID);

                            if (data == null) _connectFailCount++;
                            else
                            {
                                _connectFailCount = 0;
                                return data;
                            }

                        }
                        catch (Exception)
                        {
                            _connectFailCount++;
                        }
                    }
                }
            }
            catch { }
            if (_connectFailCount > 15)
            {
                _isconnected = false;
                client.Disconnect();
                IsDeadConnection = true;
                CleanUpRequested = true;
            }
            return null;
        }

        /// <summary>
        /// Selects the channel that later structure, value and STEL reads report on, by writing it
        /// as ASCII digits.
        /// </summary>
        private bool ChangeChannel(int channel)
        {
            return WriteChannelInt(BLECharacteristic.Characteristics.Channel, channel);
        }



        /// <summary>
        /// Writes the single byte to the first characteristic of the type; false when the type is
        /// missing or the write throws.
        /// </summary>
        private bool WriteDataByte(BLECharacteristic.Characteristics target, byte b)
        {
            try
            {
                for (int counter = 0; counter < _discovered.Count; counter++)
                {
                    BLECharacteristic chr = (BLECharacteristic)_discovered[counter];
                    if (chr.Type == target)
                    {
                        byte[] data = new byte[] { b };
                        {
                            try
                            {
                                client.WriteValue(chr.ServiceID, chr.CharacteristicID, chr.DescriptorID, data);
                                return true;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        return false;
                    }
                }
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Encodes the channel as ASCII digits: 7 gives {55} ("7"), 15 gives {49, 53} ("15"), 25
        /// gives {50, 53}, 35 gives {51, 53}, and 99 or more gives "99". Values from 40 to 98 keep
        /// the one-byte array allocated first, which holds 0. Only the first characteristic of the
        /// type is tried.
        /// </summary>
        private bool WriteChannelInt(BLECharacteristic.Characteristics target, int channel)
        {
            try
            {
                for (int counter = 0; counter < _discovered.Count; counter++)
                {
                    BLECharacteristic chr = (BLECharacteristic)_discovered[counter];
                    if (chr.Type == target)
                    {
                        byte[] data = new byte[1];
                        if (channel < 10)
                        {
                            data = new byte[] { (byte)(channel + 48) };
                        }
                        if (channel >= 10 && channel < 20)
                        {
                            data = new byte[] { 49, (byte)(channel - 10 + 48) };
                        }
                        if (channel >= 20 && channel < MAXBLECHANNELS)
                        {
                            data = new byte[] { 50, (byte)(channel - 20 + 48) };
                        }
                        if (channel >= MAXBLECHANNELS && channel < BLE_SIZE_LOGGER_DATA)
                        {
                            data = new byte[] { 51, (byte)(channel - MAXBLECHANNELS + 48) };
                        }
                        if (channel >= 99)
                        {
                            data = new byte[] { 57, 57 };
                        }
                        {
                            try
                            {
                                client.WriteValue(chr.ServiceID, chr.CharacteristicID, chr.DescriptorID, data);
                                return true;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        return false;
                    }
                }
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Sends the whole frame to the first characteristic of the type; true means the library
        /// accepted the write, and false means the type is missing or the write threw.
        /// </summary>
        private bool WriteBytes(BLECharacteristic.Characteristics target, byte[] bytes)
        {
            try
            {
                for (int counter = 0; counter < _discovered.Count; counter++)
                {
                    BLECharacteristic chr = (BLECharacteristic)_discovered[counter];
                    if (chr.Type == target)
                    {
                        {
                            try
                            {
                                // PostValue is the write-without-response call, so success here
                                // says nothing about whether the probe acted on the frame.
                                client.PostValue(chr.ServiceID, chr.CharacteristicID, bytes);
                                return true;
                            }
                            catch (Exception)
                            {
                            }
                        }
                        return false;
                    }
                }
            }
            catch
            { }
            return false;
        }

        /// <summary>
        /// Splits the value big-endian: 0x1234 gives h = 0x12 and l = 0x34.
        /// </summary>
        private void ToBytes(UInt16 number, out byte h, out byte l)
        {
            h = (byte)(number >> 8);
            l = (byte)(number & 0x00FF);
        }

        /// <summary>
        /// Frame layout: ID high byte, ID low byte, command byte, then zeros up to 15 bytes; ID 513
        /// with 'G' gives 2, 1, 71, 0, and so on.
        /// </summary>
        private bool SendSimpleCommand(byte command, ushort commandid)
        {
            byte[] bytes = new byte[BLE_SIZE_COMMAND_EXECUTE];
            for (int ii = 0; ii < BLE_SIZE_COMMAND_EXECUTE; ii++)
            {
                bytes[ii] = 0;
            }
            ToBytes(commandid, out bytes[0], out bytes[1]);
            bytes[2] = command;
            return WriteBytes(BLECharacteristic.Characteristics.CommandExecute, bytes);
        }
        /// <summary>
        /// Builds the three-byte frame of command, ID and index and sends it to the LoggerControl
        /// characteristic.
        /// </summary>
        public bool SendSimpleLoggerCommand(byte command, byte commandid, byte index)
        {
            byte[] bytes = new byte[BLE_SIZE_LOGGER_COMMAND];
            bytes[0] = command;
            bytes[1] = commandid;
            bytes[2] = index;
            return WriteBytes(BLECharacteristic.Characteristics.LoggerControl, bytes);
        }

        /// <summary>
        /// Same header as SendSimpleCommand, followed by the payload. The header takes 3 bytes, so
        /// payloads of 12 bytes or more are rejected without writing, and 11 is the maximum, which
        /// always leaves at least one trailing zero. A null payload sends a bare command.
        /// </summary>
        private bool SendCommand(byte command, ushort commandid, byte[] payload)
        {
            byte[] bytes = new byte[BLE_SIZE_COMMAND_EXECUTE];
            for (int ii = 0; ii < BLE_SIZE_COMMAND_EXECUTE; ii++)
            {
                bytes[ii] = 0;
            }
            int index = 0;
            // Arguments are evaluated left to right, so the high byte lands in bytes[0] and the
            // low byte in bytes[1], leaving index at 2.
            ToBytes(commandid, out bytes[index++], out bytes[index++]);
            bytes[index++] = command;
            if (payload != null)
            {
                if (payload.Length + index >= BLE_SIZE_COMMAND_EXECUTE)
                    return false;
                for (int ii = 0; ii < payload.Length; ii++)
                    bytes[index++] = payload[ii];
            }
            return WriteBytes(BLECharacteristic.Characteristics.CommandExecute, bytes);
        }

        /// <summary>
        /// Turns each byte into two ASCII digits, tens then ones, so 7 becomes {48, 55} ("07").
        /// Values of 100 or more give a tens value of 10 or more, so 255 gives {73, 53}.
        /// </summary>
        byte[] BytesToAsciiCharBytes(byte[] input)
        {
            ArrayList bytes = new ArrayList();
            for (int ii = 0; ii < input.Length; ii++)
            {
                byte tens = (byte)(input[ii] / 10);
                byte ones = (byte)(input[ii] % 10);
                bytes.Add(48 + tens);
                bytes.Add(48 + ones);
            }
            byte[] ret = new byte[bytes.Count];
            for (int ii = 0; ii < bytes.Count; ii++)
            {
                ret[ii] = byte.Parse(bytes[ii].ToString());
            }
            return ret;
        }

        /// <summary>
        /// Reads the response characteristic, laid out as ID high, ID low, result byte, data count,
        /// data. The data is copied whenever the count is from 1 to 15, even when the ID does not
        /// match. The result byte is returned only when the ID equals the most recent numbered
        /// command; otherwise 0 is returned, so a result of 0 looks the same as no match.
        /// </summary>
        public byte LookForCommandResponse(out byte[] data)
        {
            data = null;
            UInt16 commandid = _commandID;
            byte h;
            byte l;
            ToBytes(commandid, out h, out l);
            byte[] bytes = GetDataBytes(BLECharacteristic.Characteristics.CommandResponse);
            if (bytes != null && bytes.Length >= 3)
            {
                int datacount = bytes[3];
                if (datacount > 0 && datacount <= BLE_SIZE_COMMAND_RESPONSE)
                {
                    data = new byte[datacount];
                    for (int ii = 0; ii < datacount; ii++)
                    {
                        data[ii] = bytes[4 + ii];
                    }
                }
                if (bytes[0] == h && bytes[1] == l)
                {
                    return bytes[2];
                }
            }
            return 0;
        }

        /// <summary>
        /// Succeeds only for a reply of exactly 40 bytes; any other length returns false with data
        /// left null.
        /// </summary>
        public bool GetLoggerData(out byte[] data)
        {
            data = null;
            byte[] bytes = GetDataBytes(BLECharacteristic.Characteristics.LoggerData);
            if (bytes != null && bytes.Length == BLE_SIZE_LOGGER_DATA)
            {
                data = new byte[BLE_SIZE_LOGGER_DATA];
                for (int ii = 0; ii < BLE_SIZE_LOGGER_DATA; ii++)
                {
                    data[ii] = bytes[ii];
                }
                return true;
            }
            return false;
        }
        /// <summary>
        /// Accepts a reply of any length, including an empty one; only a failed read returns false.
        /// </summary>
        public bool GetChunkLoggerData(out byte[] data)
        {
            data = null;
            byte[] bytes = GetDataBytes(BLECharacteristic.Characteristics.LoggerData);
            if (bytes != null)
            {
                int len = bytes.Length;
                data = new byte[len];
                for (int ii = 0; ii < len; ii++)
                {
                    data[ii] = bytes[ii];
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Each numbered command advances the command ID, so LookForCommandResponse then waits for
        /// the reply to this one.
        /// </summary>
        public bool DSIIPing()
        {
            byte command = (byte)'G';
            return SendSimpleCommand(command, GetNextCommandID());
        }
        public bool LocalPing()
        {
            byte command = (byte)'L';
            return SendSimpleCommand(command, GetNextCommandID());
        }
        public bool PowerDown()
        {
            byte command = (byte)'P';
            return SendSimpleCommand(command, GetNextCommandID());
        }
        public bool ReadBytes(byte[] bytes)
        {
            byte command = (byte)'R';
            return SendCommand(command, GetNextCommandID(), bytes);
        }
        /// <summary>
        /// Sent with ID 0 and without advancing the counter, so LookForCommandResponse still
        /// matches the previous numbered command.
        /// </summary>
        public bool SetToIdle()
        {
            byte command = (byte)'I';
            return SendSimpleCommand(command, 0);
        }

        /// <summary>
        /// Selects the channel when channel is 0 or more, then polls the target with no pause
        /// between reads until a matching reply arrives or about 1.5 s pass. It returns false at
        /// once when not connected, when a read yields null, or when a reply has the wrong length.
        /// For channel replies a different channel in byte 0 means the probe has not switched yet,
        /// so it reads again. Exceptions are swallowed and reported as false.
        /// </summary>
        public bool GetData(BLECharacteristic.Characteristics target, int channel, out BLEDataSet data)
        {
            data = null;
            try
            {
                bool timeout = false;
                DateTime timein = DateTime.UtcNow;
                if (!_isconnected) return false;

                if (channel >= 0)
                {
                    ChangeChannel(channel);
                }
                Thread.Sleep(5);
                do
                {
                    byte[] bytes = this.GetDataBytes(target);
                    if (bytes == null) return false;

                    if (target == BLECharacteristic.Characteristics.ProbeStatus)
                    {
                        if (bytes.Length != PROBESTATUSBYTELEN)
                        {
                            return false;
                        }
                        lock (_lock)
                        {
                            if (ProbeDataSet == null)
                                ProbeDataSet = new BLEDataSet();
                            // Byte 0 holds the prefix in its low 5 bits and the model in its high
                            // 3; bytes 1 and 2 hold the postfix, high byte first on little-endian
                            // hosts. Bytes 0x43, 0x04, 0xD2 give prefix 3, model 2 and postfix
                            // 1234.
                            ProbeDataSet.ProbeSerialPrefix = bytes[0] & 0x1F;
                            int model = (bytes[0] & 0xE0) >> 5;
                            ProbeDataSet.Model = model;

                            byte[] postfixBytes = new byte[] { bytes[2], bytes[1] };

                            ProbeDataSet.ProbeSerialPostFix = BitConverter.ToUInt16(postfixBytes, 0);
                            if (!SerialNumber.IsValid())
                            {
                                SerialNumber = new ProbeSerialNumber(ProbeDataSet.ProbeSerialPrefix, ProbeDataSet.ProbeSerialPostFix);
                            }
                            ProbeDataSet.ProbeStatus = bytes[3];
                            ProbeDataSet.BatteryStatus = bytes[4];
                            ProbeDataSet.NumSensors = bytes[5];

                            // Uptime is in bytes 6 to 9, most significant first, reversed for
                            // BitConverter; 00 00 01 00 gives 256 seconds.
                            byte[] uptimeBytes = new byte[] { bytes[9], bytes[8], bytes[7], bytes[6] };

                            int up = BitConverter.ToInt32(uptimeBytes, 0);
                            ProbeDataSet.ProbeUpTime_Seconds = (UInt64)up;

                            // The caller gets a new BLEDataSet built from ProbeDataSet while the
                            // lock is still held.
                            data = new BLEDataSet(ProbeDataSet);
                        }
                        return true;
                    }
                    else if (target == BLECharacteristic.Characteristics.SensorStructure)
                    {
                        if (bytes.Length != SENSORDATABYTELEN)
                        {
                            return false;
                        }
                        // Structure layout: channel in the low 6 bits of byte 0, sensor code in
                        // bytes 1 and 2, unit in byte 3, status in byte 4, gateway serial in bytes
                        // 5 to 8, multi-byte fields most significant first.
                        int chan = bytes[0] & 0x3F;
                        if (chan == channel)
                        {
                            byte[] gwsnBytes = new byte[] { bytes[8], bytes[7], bytes[6], bytes[5] };
                            byte[] sensorBytes = new byte[] { bytes[2], bytes[1] };

                            data = new BLEDataSet(ProbeDataSet);
                            data.Channel = bytes[0] & 0x3F;
                            data.GWSerialNum = BitConverter.ToUInt32(gwsnBytes, 0);
                            data.Unit = bytes[3];
                            data.Sensor = BitConverter.ToUInt16(sensorBytes, 0);
                            data.Status = bytes[4];
                            // The structure becomes the channel's cache entry; later value and
                            // STEL replies update this same entry.
                            StoreForLater(channel, data);
                            return true;
                        }
                    }
                    else if (target == BLECharacteristic.Characteristics.SensorValues)
                    {
                        if (bytes.Length != SENSORVALUEBYTELEN)
                        {
                            return false;
                        }
                        int chan = bytes[0] & 0x3F;
                        // Bit 7 of byte 0 marks a button press and is recorded even when the reply
                        // is for another channel.
                        if ((bytes[0] & 0x80) > 0) _buttonpush = true;
                        if (chan == channel)
                        {
                            // A value needs the channel's cached structure; without one the reply
                            // is dropped and polling continues until the timeout.
                            data = GetChannelData(channel);
                            if (data != null)
                            {
                                // The float is read straight from bytes 1 to 4 in host byte order,
                                // unlike the reversed integer fields.
                                data.Value = BitConverter.ToSingle(bytes, 1);
                                StoreForLater(channel, data);
                                return true;
                            }
                        }
                    }
                    else if (target == BLECharacteristic.Characteristics.SensorSTELs)
                    {
                        if (bytes.Length != SENSORVALUEBYTELEN + 1)
                        {
                            return false;
                        }
                        int chan = bytes[0] & 0x3F;
                        if (chan == channel)
                        {
                            // STEL replies: byte 1 is the sample count and bytes 2-5 are a float.
                            // A channel without structure yields no STEL and is polled until the
                            // timeout.
                            int samples = bytes[1];
                            data = GetChannelData(channel);
                            if (data != null)
                            {
                                data.STEL = BitConverter.ToSingle(bytes, 2);
                                data.Samples = samples;
                                StoreForLater(channel, data);
                                return true;
                            }
                        }
                    }
                    // The 1500 ms limit counts from entry, including the channel write and the 5
                    // ms wait.
                    TimeSpan diff1 = DateTime.UtcNow - timein;
                    if (diff1.TotalMilliseconds > 1500) timeout = true;
                } while (!timeout);
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Null data and channels outside 0 to 29 are ignored.
        /// </summary>
        void StoreForLater(int channel, BLEDataSet data)
        {
            if (data != null)
            {
                if (channel >= 0 && channel < MAXBLECHANNELS)
                {
                    lock (_lock)
                    {
                        ChannelDataSet[channel] = data;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the stored object itself, so GetData's changes to Value, STEL and Samples change
        /// the cached entry directly.
        /// </summary>
        public BLEDataSet GetChannelData(int channel)
        {
            if (channel >= 0 && channel < MAXBLECHANNELS)
            {
                BLEDataSet data;
                lock (_lock)
                {
                    data = ChannelDataSet[channel];
                }
                return data;
            }
            return null;
        }




        /// <summary>
        /// Returns null unless the probe is connected, structure is marked discovered, at least
        /// five characteristics are filed and a status reply has been read. It lists channels 0 to
        /// NumSensors - 1 that have cache entries, stamps the snapshot with UTC time in round-trip
        /// "o" format, and returns null if anything throws.
        /// </summary>
        public BLEJson GenerateJSON()
        {
            if (!IsConnected || !StructuredDiscovered || !HasDiscoveredDSIIProbe)
            {
                return null;
            }
            try
            {

                // GetChannelData takes this same lock again inside the loop; C# locks are
                // re-entrant on the same thread, so this does not deadlock.
                lock (_lock)
                {

                    if (ProbeDataSet == null)
                        return null;

                    BLEJson json = new BLEJson();
                    json.battery = ProbeDataSet.GetBatteryStatus();
                    json.serialNumber = ProbeDataSet.FormatSerialNumber();
                    json.stationID = "";
                    json.model = ProbeDataSet.ModelString();
                    json.timeStamp = DateTime.UtcNow.ToString("o");
                    json.status = ProbeDataSet.GetProbeStatus();
                    json.uptime = ProbeDataSet.ProbeUpTime_Seconds.ToString();
                    // Clearing the flag still returns this snapshot without sensors, but later
                    // calls return null until the caller sets StructuredDiscovered again.
                    if (ProbeDataSet.NumSensors == 0)
                        StructuredDiscovered = false;

                    // Read once because reading clears the flag; every sensor entry in this
                    // snapshot carries the same value.
                    bool button = IsButtonPushed;
                    for (int ii = 0; ii < ProbeDataSet.NumSensors; ii++)
                    {
                        BLEDataSet data = GetChannelData(ii);
                        if (data != null)
                        {
                            BLEJsonSensor sensor = new BLEJsonSensor();
                            sensor.id = data.GWSerialNum;
                            sensor.sensor = data.SensorName();
                            sensor.unit = data.UnitName();
                            sensor.unitCode = data.Unit;
                            sensor.code = data.Sensor;
                            sensor.value = data.Value;
                            sensor.status = data.Status;
                            sensor.auxbutton = button;
                            json.data.Add(sensor);
                        }
                    }
                    return json;
                }
            }
            catch (Exception)
            { }
            return null;
        }
    }
}
