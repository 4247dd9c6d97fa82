/*
 * Runs one background worker thread that owns a small pool of DSIIBLE device objects. The thread
 * drives their discovery, reads each probe's sensor structure, then polls a status read once a
 * minute and one sensor channel per device on each pass. It republishes a JSON snapshot and a
 * comma-separated list of connected serial numbers, which other threads read under a shared lock.
 * Callers queue one outbound command at a time by setting shared fields (target server ID, command
 * type, payload) and switching the mode to Sending. The worker executes that command on the
 * matching device, waits for an ACK, NAK or STX reply or an 8.1 second timeout, and stores the
 * result in _CommandResponse, which CommandAndResponse polls. Devices that drop out are replaced
 * with fresh ones, and searching restarts.
 */
using nsoftware.IPWorksBLE;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading;




namespace com.PrineRex.Shared.BLECore
{
    public class DSII_BLEManager
    {
        /// <summary>
        /// Length of the search window in minutes, measured from _started. When it runs out, the
        /// worker stops searching, shuts down devices that never finished discovery and moves to
        /// Running.
        /// </summary>
        public const int TIMEOUTMINS = 5;
        /// <summary>
        /// Size of the device pool. The worker creates this many DSIIBLE objects at start-up, and
        /// the cleanup loop replaces each removed one, so the pool keeps this size.
        /// </summary>
        public const int NUMPROBESTOLOOKFOR = 3;

        // Serial stuff
        public const int ACK = 6;
        /// <summary>
        /// ACK, NAK and STX are compared with the code byte returned by LookForCommandResponse. STX
        /// means the reply carries data, and it maps to ACKnDATA.
        /// </summary>
        public const int NAK = 21;
        private const int STX = 2;

        public const float BLEManagerVersion = 1.1f;
        /// <summary>
        /// Keeps the worker loop running. Start sets it, while Stop or any exception inside a loop
        /// pass clears it. CommandAndResponse and the download helpers return false while it is
        /// false.
        /// </summary>
        bool _threadrunning = false;
        Thread _workerthread = null;

        public float GetBLEManagerVersion()
        {
            return BLEManagerVersion;
        }

        public string GetBLEManagerVersionString()
        {
            return BLEManagerVersion.ToString();
        }

        /// <summary>
        /// The device pool. The worker thread adds, sorts, removes and replaces entries, and the
        /// public query methods scan it to find a device by serial number.
        /// </summary>
        public List<DSIIBLE> _devices = new List<DSIIBLE>();
        /// <summary>
        /// Shared registry of found server IDs, passed by ref into every DSIIBLE. The cleanup loop
        /// removes a device's FoundServerID from it before dropping that device.
        /// </summary>
        BLEFoundIDS _foundIDs = new BLEFoundIDS();

        #region BLE_MGR_INIT

        /// <summary>
        /// Starts both published strings as empty, so that Length and Contains work on them before
        /// the worker first writes them.
        /// </summary>
        public DSII_BLEManager()
        {
            ThreadStatus = ThreadStatusTypes.Stopped;
            TheJSON = "";
            TheConnectedDeviceList = "";
        }

        /// <summary>
        /// Guards TheJSON and TheConnectedDeviceList between the worker thread and the readers
        /// calling the GetThreadSafe methods.
        /// </summary>
        private object _lock = new object();

        /// <summary>
        /// Countdown of idle passes. When it goes below zero, the connected list is cleared and
        /// rebuilt from the devices connected at that moment.
        /// </summary>
        private int _connectedDeviceListReset = 50;

        /// <summary>
        /// FoundServerID of the device the pending command targets. The Sending and
        /// WaitingForResponse stages match devices against it.
        /// </summary>
        private string _CommandServerID = "";


        /// <summary>
        /// Comma-separated formatted serial numbers of the fully discovered devices, for example
        /// "09-1901, 09-1902". It is appended to during each pass and cleared by ResetSearching and
        /// by the periodic reset.
        /// </summary>
        public string TheConnectedDeviceList
        {
            get;
            set;
        }

        /// <summary>
        /// Latest serialized BLEMasterJson. It is written by the worker, or by
        /// GeneratedSimulatedJSON when simulation is on.
        /// </summary>
        public string TheJSON
        {
            get;
            set;
        }

        /// <summary>
        /// Copies the list under the lock and adds a trailing newline only when it is non-empty.
        /// "09-1901" is returned as "09-1901\n", and "" stays "".
        /// </summary>
        public string GetThreadSafeConnectedList()
        {
            lock (_lock)
            {
                string conn = TheConnectedDeviceList;
                if (conn.Length > 0) conn += "\n";
                return conn;
            }
        }


        /// <summary>
        /// In simulation mode, every call regenerates the simulated snapshot before it is returned.
        /// This means the simulated values advance once per read.
        /// </summary>
        public string GetThreadSafeJSON()
        {
            if (_isSimulated)
            {
                lock (_lock)
                {
                    // GeneratedSimulatedJSON takes _lock again inside this block. A C# lock is
                    // reentrant for the same thread, so the nested acquire does not block.
                    GeneratedSimulatedJSON();
                }
            }
            lock (_lock)
            {
                return TheJSON;
            }
        }

        /// <summary>
        /// Only clears the flag. The worker finishes its current pass, exits the do-while loop and
        /// then sets the status to Stopped.
        /// </summary>
        public void Stop()
        {
            _threadrunning = false;
        }



        public ThreadStatusTypes ThreadStatus
        {
            get; set;
        }



        /// <summary>
        /// Queues a command by server ID instead of serial number. _commandPayload is not changed
        /// here, so a ReadBytes command sent this way uses whatever payload was stored last.
        /// </summary>
        public void SetOutboundCommand(OutboundCommandType c, string serverID)
        {
            _CommandServerID = serverID;
            _outboundCommand = c;
            _commandMode = CommandMode.Sending;
            _CommandResponse = CommandResponseType.None;

            // Moving straight from Searching to Running means the worker's search-end branch does
            // not run for this command. Unfinished devices are therefore not shut down.
            if (ThreadStatus == ThreadStatusTypes.Searching)
            {
                ThreadStatus = ThreadStatusTypes.Running;
            }
        }

        /// <summary>
        /// Result of the last command. It stays None until the worker records ACK, NAK, ACKnDATA,
        /// Error or Timeout.
        /// </summary>
        public CommandResponseType CommandResponse => _CommandResponse;
        #endregion


        #region WORKER_THREAD
        // WORKER THREAD

        private bool _isSimulated = false;

        /// <summary>
        /// Creates and starts the worker thread. The flag is set before Thread.Start, so the
        /// do-while condition already holds when the thread first checks it.
        /// </summary>
        public void Start()
        {
            _workerthread = new Thread(WorkerThread);
            _threadrunning = true;
            _workerthread.Start();
        }

        /// <summary>
        /// Only sets the flag. From then on, GetThreadSafeJSON returns generated data, and the
        /// worker thread is neither started nor stopped here.
        /// </summary>
        public void StartSimulation()
        {
            _isSimulated = true;
        }



        /// <summary>
        /// A command moves through these modes in order: Sending, then WaitingForResponse, then
        /// ResponseReceived, then Idle. The worker builds the JSON snapshot only while the mode is
        /// Idle.
        /// </summary>
        enum CommandMode
        {
            Idle = 0,
            Sending,
            WaitingForResponse,
            ResponseReceived
        }

        private CommandMode _commandMode = CommandMode.Idle;

        public enum OutboundCommandType
        {
            None = 0,
            LocalPing,
            DSIIPing,
            PowerDown,
            ReadBytes,
            WriteBytes
        };

        /// <summary>
        /// None means no result yet, and CommandAndResponse keeps waiting while it holds. Timeout
        /// is set by the worker after 8.1 seconds, or by CommandAndResponse after its own wait of
        /// about 10 seconds.
        /// </summary>
        public enum CommandResponseType
        {
            None = 0,
            NAK,
            ACK,
            ACKnDATA,
            Timeout,
            Error
        };

        /// <summary>
        /// Searching covers discovery and the 5-minute window. Running means the search has ended
        /// and polling continues. Stopped is set when the worker loop exits.
        /// </summary>
        public enum ThreadStatusTypes
        {
            Stopped = 0,
            Searching,
            Running,
            Error
        };

        private OutboundCommandType _outboundCommand = OutboundCommandType.None;

        /// <summary>
        /// Copy of the caller's payload, made by Command_ReadBytes and CommandAndResponse.
        /// DoExecuteCommand sends it for ReadBytes.
        /// </summary>
        private byte[] _commandPayload = null;
        /// <summary>
        /// Copy of an STX reply, stored only when the reply has 1 to 31 bytes. CommandAndResponse
        /// returns it without its first byte.
        /// </summary>
        private byte[] _ResponsePayload = null;

        private CommandResponseType _CommandResponse = CommandResponseType.None;

        /// <summary>
        /// Set by DoExecuteCommand when a command is sent. The 8100 ms response timeout is measured
        /// from it.
        /// </summary>
        private DateTime _commandSentAt = DateTime.Now;


        // ONCE STARTED - SITS IN ONE MAIN LOOP UNTIL STOPPED

        private DateTime _started = DateTime.UtcNow;
        /// <summary>
        /// Runs the whole device lifecycle in one loop. Each pass tops up the pool, finishes
        /// discovery for connected devices, may end the search, polls and publishes data when idle,
        /// moves the pending command forward one stage, then replaces devices flagged for cleanup.
        /// Locals keep the per-device channel positions and the timing statistics across passes.
        /// </summary>
        private void WorkerThread()
        {
            Hashtable lastChannelQuery = new Hashtable();
            Hashtable channelArray = new Hashtable();

            int id = 0;
            // Fills the pool with NUMPROBESTOLOOKFOR devices. They all share _foundIDs.
            while (id < NUMPROBESTOLOOKFOR)
            {
                _devices.Add(new DSIIBLE(ref _foundIDs));
                id += 1;
            }

            // Only the first device starts searching. The others are started one at a time as
            // earlier devices connect, in the loop below.
            _devices[0].FindDSIIProbe();

            ThreadStatus = ThreadStatusTypes.Searching;

            DateTime lastProbeHeartBeat = DateTime.UtcNow;
            DateTime nextScan = DateTime.UtcNow;

            DateTime started = DateTime.Now;
            double totaltime = 0.0;
            int timetests = 0;
            // Readings whose Sensor field equals this value feed the interval statistics kept
            // further down.
            int channelID = 177;
            DateTime lasttemptime = DateTime.Now;
            double totaltemptime = 0.0;
            int temptimetests = 0;

            double minval = double.MaxValue;
            double maxval = double.MinValue;


            DateTime lasthumtime = DateTime.Now;
            double totalhumtime = 0.0;
            int humtimetests = 0;
            double lasthumval = 0.0;

            DateTime firstvaluetime = DateTime.MinValue;
            // Connected count from the previous idle pass. A drop below it triggers cleanup of
            // devices that are not connected or are dead.
            int lastconncount = 0;

            do  // while( _threadrunning )
            {
                try
                {
                    #region IF_IN_SEARCH_MODE_KEEP_SEARCHING

                    if (ThreadStatus == ThreadStatusTypes.Searching)
                    {
                        // While searching, adds one device per pass until the pool is full again.
                        if (_devices.Count < NUMPROBESTOLOOKFOR)
                        {
                            // Make a new device delegate
                            DSIIBLE newone = new DSIIBLE(ref _foundIDs);
                            _devices.Add(newone);
                        }
                    }
                    #endregion


                    // Set when any device is flagged for cleanup in this pass. It gates the
                    // replacement loop near the end of the pass.
                    bool cleaned = false;

                    // LOOK FOR DEVICES THAT ARE NOT YET FIND SERVICES
                    foreach (DSIIBLE d in _devices)
                    {

                        // If discovered and connected - find the data discovery commands also
                        if (d.IsDiscoverable == true && d.IsConnected == true && d.HasDiscoveredDSIIProbe == true)
                        {

                            // Make sure it's not still searching - reset
                            if (ThreadStatus == ThreadStatusTypes.Searching)
                            {
                                // Once any device is fully connected during a search, this starts
                                // FindDSIIProbe on the first device in the pool that is not
                                // connected. Discovery is handed along the pool one device at a
                                // time.
                                foreach (DSIIBLE bd in _devices)
                                {
                                    if (bd.IsConnected == false)
                                    {
                                        bd.FindDSIIProbe();
                                        break; // !!!! Assume first in this list is the first one found
                                               // if this time it's not, it'll be fixed next time :)
                                    }
                                }
                            }
                            // Got a connected device and found the services
                            if (d.StructuredDiscovered == false)
                            {
                                BLEDataSet bdt;
                                // Structure discovery reads ProbeStatus for the sensor count, then
                                // reads SensorStructure for each sensor index. It repeats on every
                                // pass until it succeeds.
                                if (d.GetData(BLECharacteristic.Characteristics.ProbeStatus, -1, out bdt) == true)
                                {
                                    int numsensors = bdt.NumSensors;
                                    if (numsensors > 0)
                                    {
                                        d.NumberOfSensors = numsensors;
                                    }

                                    bool failed = false;
                                    // Now get each sensor
                                    for (int i = 0; i < numsensors; i++)
                                    {
                                        // A failed structure read gets one retry after 50 ms. A
                                        // second failure leaves StructuredDiscovered false, so the
                                        // whole sequence runs again on the next pass.
                                        if (d.GetData(BLECharacteristic.Characteristics.SensorStructure, i, out bdt) == false)
                                        {
                                            Thread.Sleep(50);
                                            // try once again !
                                            if (d.GetData(BLECharacteristic.Characteristics.SensorStructure, i, out bdt) == false)
                                            {
                                                failed = true;
                                            }
                                        }
                                    }

                                    // A probe that reports zero sensors is never marked as
                                    // structured. Such a device never appears in the JSON or in
                                    // the connected list.
                                    if (failed == false && numsensors > 0)
                                    {
                                        d.StructuredDiscovered = true;
                                    }
                                }
                            }
                        }
                        // Dead connections are flagged here, and the flag also sets cleaned, so
                        // they are replaced at the end of this same pass.
                        if (d.IsDeadConnection == true)
                        {
                            d.CleanUpRequested = true;
                        }
                        if (d.CleanUpRequested == true)
                        {
                            cleaned = true;
                        }
                    }

                    #region SEE_IF_NEED_TO_STOP_SEARCH
                    // WHEN SEARCH TIME IS REACHED, TERMINATE SEARCH
                    if (ThreadStatus == ThreadStatusTypes.Searching)
                    {
                        TimeSpan interval = DateTime.UtcNow - _started;
                        // The search ends after the time window, or as soon as any command is
                        // pending (mode not Idle), so that the command gets the link without a
                        // search running alongside it.
                        if (interval.TotalMinutes > TIMEOUTMINS || _commandMode != CommandMode.Idle)
                        {
                            // Shutdown all unused connections

                            foreach (DSIIBLE de in _devices)
                            {
                                // Devices that did not finish every stage (connection, probe
                                // discovery, structure) are shut down. Complete devices only have
                                // their search stopped.
                                if (de.IsConnected == false || de.HasDiscoveredDSIIProbe == false || de.StructuredDiscovered == false)
                                {

                                    de.ShutDown();
                                    de.IsDiscoverable = false;
                                }
                                else
                                {
                                    // FIND LOOK TIMEOUT's NOT WORKING WELL - ADD THIS FOR BETTER UX
                                    de.StopSearching();
                                }
                            }
                            
                            ThreadStatus = ThreadStatusTypes.Running;
                            totaltime = 0.0;
                            timetests = 0;
                        }
                    }
                    #endregion

                    // if we're running, check data readings for each device
                    // update minute by minute
                    if (ThreadStatus == ThreadStatusTypes.Running || ThreadStatus == ThreadStatusTypes.Searching)
                    {
                        // doProbeStatus fires at most once a minute, driven by nextScan. doChannel
                        // allows one sensor-channel read per device on this pass.
                        bool doProbeStatus = false;
                        bool doChannel = false;

                        // GET PROBE STATUS/HEARTBEAT - once per minute
                        if (DateTime.UtcNow > nextScan)
                        {
                            doProbeStatus = true;
                            nextScan = DateTime.UtcNow.AddMinutes(1);
                        }

                        // SEND QUERY : Request data from next channel
                        if (DateTime.UtcNow > lastProbeHeartBeat)
                        {
                            // lastProbeHeartBeat is set to the current time, so this test is true
                            // on almost every later pass. Each pass therefore queries one channel
                            // per device.
                            doChannel = true;
                            lastProbeHeartBeat = DateTime.UtcNow;
                        }

                        // Polling and publishing are skipped while a command is in progress, so
                        // the command's reply is not interleaved with data reads.
                        if (_commandMode == CommandMode.Idle)
                        {
                            BLEMasterJson jstruct = new BLEMasterJson();
                            jstruct.dataSource = "BLE";
                            switch (ThreadStatus)
                            {
                                case ThreadStatusTypes.Error:
                                    jstruct.threadStatus = "Error";
                                    break;
                                case ThreadStatusTypes.Running:
                                    jstruct.threadStatus = "Running";
                                    break;
                                case ThreadStatusTypes.Searching:
                                    jstruct.threadStatus = "Searching";
                                    break;
                                case ThreadStatusTypes.Stopped:
                                    jstruct.threadStatus = "Stopped";
                                    break;
                            }


                            // Sort the List
                            if (_devices.Count > 1)
                            {
                                // Sorts the pool using DSIIBLE's own comparison, so the device
                                // order in the JSON follows that ordering.
                                _devices.Sort();
                            }


                            // COUNT HOW MANY ARE STILL CONNECTED .... IF FEWER CONNECTED THAN LAST LOOP REQUEST CLEANUP
                            int lastcount = 0;
                            // A device that is both connected and dead adds one and subtracts one,
                            // so it counts as zero.
                            foreach (DSIIBLE d in _devices)
                            {
                                if (d != null && d.IsConnected == true)
                                {
                                    ++lastcount;
                                }
                                if (d != null && d.IsDeadConnection == true)
                                {
                                    --lastcount;
                                }
                            }

                            // If the previous pass counted 2 and this one counts 1, every device
                            // that is not connected or is dead is flagged for cleanup.
                            if (lastcount < lastconncount)
                            {
                                foreach (DSIIBLE d in _devices)
                                {
                                    if (d != null && d.IsConnected == false)
                                    {
                                        d.CleanUpRequested = true;
                                    }
                                    if (d != null && d.IsDeadConnection == true)
                                    {
                                        d.CleanUpRequested = true;
                                    }
                                }
                                cleaned = true;
                            }
                            lastconncount = lastcount;



                            // RESET EVERY "_connectedDeviceListReset"
                            _connectedDeviceListReset--;
                            // Starting from 50, the counter goes below zero on the 51st idle pass.
                            // The list is then cleared and rebuilt, so serial numbers of departed
                            // devices drop out.
                            if (_connectedDeviceListReset < 0)
                            {
                                TheConnectedDeviceList = "";
                                _connectedDeviceListReset = 50;
                            }



                            // EVERY LOOP GETS THE DATA !

                            foreach (DSIIBLE d in _devices)
                            {
                                // Each server ID gets a channel position that starts at 0 on first
                                // sight. Devices that are not yet connected still get an entry.
                                if (lastChannelQuery.ContainsKey(d.FoundServerID) == false)
                                {
                                    lastChannelQuery.Add(d.FoundServerID, 0);
                                }

                                int lastid = (int)lastChannelQuery[d.FoundServerID];

                                // GET CONNECTED DEVICES......
                                if (d.IsConnected == true && d.HasDiscoveredDSIIProbe == true && d.StructuredDiscovered == true)
                                {
                                    // The list is changed under the lock because
                                    // GetThreadSafeConnectedList reads it from other threads.
                                    lock( _lock )
                                    {
                                        // CREATE A LIST OF CONNECTED DEVICES... IF _serialNumber has not been added
                                        string value = d.SerialNumber.Formatted();
                                        // A serial number is appended only when the text is not
                                        // already in the list. This keeps one entry per device
                                        // across passes until the next reset.
                                        if (TheConnectedDeviceList.Contains(value) == false)
                                        {
                                            if (TheConnectedDeviceList.Length != 0)
                                            {
                                                TheConnectedDeviceList += ", ";
                                            }
                                            TheConnectedDeviceList += value;
                                        }
                                    }


                                    if (doProbeStatus == true)
                                    {
                                        // Refreshes the probe status once a minute. The result is
                                        // discarded here.
                                        d.GetData(BLECharacteristic.Characteristics.ProbeStatus, -1, out _ );
                                    }

                                    // Heartbeat . . . .
                                    if (doChannel == true)
                                    {
                                        DateTime _startNextQuery = DateTime.Now;

                                        // GET NEXT SENSOR FROM QUERY ARRAY FOR THIS DEVICE................
                                        if (channelArray.ContainsKey(d.FoundServerID) == false)
                                        {
                                            // The channel query order for a device is built once,
                                            // on its first channel query, and cached under its
                                            // server ID.
                                            int[] temparray = d.CreateChannelQueryArrayV2();
                                            channelArray.Add(d.FoundServerID, temparray);
                                        }

                                        int[] queryme = (int[])channelArray[d.FoundServerID];
                                        // The index advances before it is used, and wraps past the
                                        // end. With a 3-entry array the reads go to positions 1,
                                        // 2, 0, 1, and so on, so position 0 is read only after the
                                        // first wrap.
                                        ++lastid;
                                        if (lastid >= queryme.Length)
                                        {
                                            lastid = 0;
                                        }

                                        lastChannelQuery[d.FoundServerID] = lastid;

                                        int whichOne = queryme[lastid];

                                        // Every time the position lands on a multiple of 4, the
                                        // elapsed time since the last such point is added to the
                                        // running total.
                                        if (lastid % 4 == 0)
                                        {
                                            TimeSpan newinterval = DateTime.Now - started;
                                            started = DateTime.Now;
                                            totaltime += newinterval.TotalSeconds;
                                            ++timetests;
                                            if (timetests > 0 && ThreadStatus == ThreadStatusTypes.Running)
                                            {
                                                double avg = totaltime / timetests;
                                            }
                                        }

                                        // Reads the sensor values for the chosen channel.
                                        // dataResult1 is checked for null below, before it is
                                        // used.
                                        if (d.GetData(BLECharacteristic.Characteristics.SensorValues, whichOne, out var dataResult1) == true)
                                        {
                                            TimeSpan retention = DateTime.Now - _startNextQuery;
                                        }

                                        try
                                        {
                                            if (dataResult1 != null)
                                            {
                                                // For the tracked sensor, records the time since the
                                                // last read of it and the time since its value last
                                                // changed. Both are added to the totals only while
                                                // the status is Running.
                                                if (dataResult1.Sensor == channelID)
                                                {
                                                    TimeSpan newinterval = DateTime.Now - lasthumtime;

                                                    lasthumtime = DateTime.Now;
                                                    double newone = dataResult1.Value;
                                                    if (newone != lasthumval)
                                                    {
                                                        TimeSpan diff = DateTime.Now - lasttemptime;

                                                        lasttemptime = DateTime.Now;
                                                        if (ThreadStatus == ThreadStatusTypes.Running)
                                                        {
                                                            totaltemptime += diff.TotalSeconds;
                                                            ++temptimetests;
                                                            double avg2 = totaltemptime / temptimetests;

                                                        }


                                                    }
                                                    lasthumval = newone;
                                                    if (ThreadStatus == ThreadStatusTypes.Running)
                                                    {
                                                        totalhumtime += newinterval.TotalSeconds;
                                                        ++humtimetests;
                                                        if (newinterval.TotalSeconds < minval)
                                                            minval = newinterval.TotalSeconds;
                                                        if (newinterval.TotalSeconds > maxval)
                                                            maxval = newinterval.TotalSeconds;

                                                        double avg = totalhumtime / humtimetests;

                                                        // The first tracked value seen while Running starts
                                                        // a 120-second settling period and restarts the
                                                        // value-change timing from that moment.
                                                        if (firstvaluetime == DateTime.MinValue)
                                                        {
                                                            firstvaluetime = DateTime.Now;
                                                            lasttemptime = DateTime.Now;
                                                            totaltemptime = 0.0;
                                                            temptimetests = 0;
                                                        }

                                                        TimeSpan now = DateTime.Now - firstvaluetime;
                                                        if (now.TotalSeconds > 120.0) // WAIT A BIT UNTIL WE HAVE LEGIT DATA
                                                        {
                                                            double qqavg = totalhumtime / humtimetests;
                                                            double tempqqavg = totaltemptime / temptimetests;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        catch
                                        {
                                        }
                                    }

                                    // Only devices that finished all three discovery stages reach
                                    // this point, so only they appear in the published JSON.
                                    BLEJson newOne = d.GenerateJSON();

                                    // SEND SINGLE PACK DATA
                                    jstruct.devices.Add(newOne);
                                }
                            }


                            lock (_lock)
                            {
                                // The snapshot is serialized and stored under the lock, so readers
                                // never see a half-written string.
                                string serialized = Newtonsoft.Json.JsonConvert.SerializeObject(jstruct);
                                TheJSON = serialized;
                            }
                        }

                        // ONE LOOP
                        if (_commandMode == CommandMode.ResponseReceived)
                        {
                            // A finished command returns to Idle here. That happens on the next
                            // pass, after the worker has recorded the result, and polling resumes
                            // on the pass after that.
                            _commandMode = CommandMode.Idle;
                        }
                    }



                    #region PERFORM_PROBE_ACTIONS
                    // Send a command -- always ROUNDTRIP

                    if (_commandMode == CommandMode.Sending && _outboundCommand != OutboundCommandType.None)
                    {
                        // Sends the command to each device whose FoundServerID matches the target.
                        // If no device matches, the mode stays Sending.
                        foreach (DSIIBLE d in _devices)
                        {
                            if (d.FoundServerID.CompareTo(_CommandServerID) == 0)
                            {
                                if (DoExecuteCommand(d, _outboundCommand, _commandPayload) == true)
                                {
                                    _commandMode = CommandMode.WaitingForResponse;
                                }
                                else
                                {
                                    _commandMode = CommandMode.Idle;
                                }
                            }
                        }
                    }

                    if (_commandMode == CommandMode.WaitingForResponse)
                    {
                        foreach (DSIIBLE d in _devices)
                        {
                            if (d.FoundServerID.CompareTo(_CommandServerID) == 0)
                            {
                                byte[] resparray;
                                // A code of 0 means no reply yet, and the loop keeps waiting until
                                // the timeout check below.
                                byte code = d.LookForCommandResponse(out resparray);
                                if (code != 0)
                                {
                                    // Error is the default for an unrecognized code. ACK, NAK and
                                    // STX overwrite it.
                                    _CommandResponse = CommandResponseType.Error;
                                    if (code == ACK)
                                    {
                                        _CommandResponse = CommandResponseType.ACK;
                                    }
                                    if (code == NAK)
                                    {
                                        _CommandResponse = CommandResponseType.NAK;
                                    }
                                    if (code == STX)
                                    {
                                        _CommandResponse = CommandResponseType.ACKnDATA;
                                        // A data reply is copied only when it has 1 to 31 bytes.
                                        // Otherwise _ResponsePayload stays as it was, which is
                                        // null after Command_ReadBytes or CommandAndResponse.
                                        if (resparray != null && resparray.Length > 0 && resparray.Length < 32)
                                        {
                                            _ResponsePayload = new byte[resparray.Length];
                                            for (int i = 0; i < resparray.Length; i++)
                                            {
                                                _ResponsePayload[i] = resparray[i];
                                            }
                                        }
                                    }
                                    // An Error result does not end the wait. The mode stays
                                    // WaitingForResponse until the timeout, but CommandAndResponse
                                    // sees a value other than None and returns at once.
                                    if (_CommandResponse != CommandResponseType.Error)
                                    {
                                        _commandMode = CommandMode.ResponseReceived;
                                        d.SetToIdle();
                                        break;
                                    }
                                }
                                TimeSpan cmdInterval = DateTime.Now - _commandSentAt;
                                // 8100 ms after DoExecuteCommand stamped _commandSentAt, the
                                // command is closed as a Timeout and the device is set back to
                                // idle.
                                if (cmdInterval.TotalMilliseconds > 8100)
                                {
                                    _commandMode = CommandMode.ResponseReceived;
                                    _CommandResponse = CommandResponseType.Timeout;
                                    d.SetToIdle();
                                    break;
                                }
                            }
                        }
                        // The timeout also applies when the target device is no longer in the list.
                        if (_commandMode == CommandMode.WaitingForResponse && (DateTime.Now - _commandSentAt).TotalMilliseconds > 8100)
                        {
                            _commandMode = CommandMode.ResponseReceived;
                            _CommandResponse = CommandResponseType.Timeout;
                        }
                    }
                    #endregion

                    bool bsomecleaned = false;
                    int trycount = 0;
                    // trycount is incremented before the comparison, so the loop runs at most 9
                    // passes. Each pass removes one flagged device.
                    while (cleaned == true && ( trycount = trycount + 1 ) < 10 )
                    {
                        bsomecleaned = true;
                        int i1 = -1;
                        for (int i = 0; i < _devices.Count; i++)
                        {
                            // Keeps the highest flagged index, so the device with the highest
                            // index goes first. With devices 0 and 2 flagged, pass one removes
                            // index 2, pass two removes index 0, and pass three finds none and
                            // ends the loop.
                            if (_devices[i].CleanUpRequested == true)
                                i1 = i;
                        }
                        if (i1 >= 0)
                        {
                            try
                            {
                                // The replacement device starts searching at once, and the pool
                                // size stays constant.
                                _foundIDs.RemoveID(_devices[i1].FoundServerID);
                                _devices.RemoveAt(i1);
                                DSIIBLE one = new DSIIBLE(ref _foundIDs);
                                _devices.Add(one);
                                one.FindDSIIProbe();
                            }
                            catch (Exception)
                            {
                            }
                        }
                        else
                        {
                            cleaned = false;
                        }
                    }
                    if (bsomecleaned == true)
                    {
                        // Runs whenever the cleanup loop was entered, even if no device was
                        // removed. Status returns to Searching and the 5-minute window restarts.
                        ResetSearching();
                    }

                }
                catch
                {
                    // Any exception in a pass ends the thread. The status then becomes Stopped.
                    _threadrunning = false;
                }
            }
            while (_threadrunning == true);

            ThreadStatus = ThreadStatusTypes.Stopped;
        }
        #endregion






        /// <summary>
        /// Restarts the search. It resets the time window, clears the connected list under the
        /// lock, and sets FindDSIIProbe running again on every device that is not connected.
        /// </summary>
        public void ResetSearching()
        {
            ThreadStatus = ThreadStatusTypes.Searching;

            _started = DateTime.UtcNow;
            lock (_lock)
            {
                TheConnectedDeviceList = "";
            }

            foreach (DSIIBLE d in _devices)
            {
                if (d.IsConnected == false)
                {
                    d.FindDSIIProbe();
                }
            }
        }



        // SIMULATED JSON

        private float _simtemp = 20.0f;
        /// <summary>
        /// Starting values of the simulated readings. Each call to GeneratedSimulatedJSON adds a
        /// fixed step to them. _simco starts at the float default of 0.
        /// </summary>
        private float _simrh = 11.0f;
        private float _simco;
        private float _simco2 = 370.0f;

        /// <summary>
        /// The simulated snapshot is built once, then updated in place on each call.
        /// </summary>
        private BLEMasterJson _simdata;

        private DateTime _simstartedat = DateTime.MinValue;

        /// <summary>
        /// On the first call, builds two fixed devices with three sensors each. The first device's
        /// third sensor is CO, and the second device's third sensor is CO2.
        /// </summary>
        public void GeneratedSimulatedJSON()
        {
            if (_simdata == null)
            {
                _simstartedat = DateTime.UtcNow;
                _simdata = new BLEMasterJson();
                _simdata.dataSource = "BLE";
                _simdata.threadStatus = "Running";
                BLEJson data1 = new BLEJson();
                data1.battery = "OK";
                data1.comID = "-1";
                data1.generator = "DSII";
                data1.serialNumber = "09-1901";
                data1.stationID = "Test1";
                data1.status = "OK";
                data1.version = 1.0f;
                data1.token = "";
                data1.timeStamp = DateTime.UtcNow.ToString("o");

                BLEJsonSensor dss = new BLEJsonSensor();
                dss.code = 0;
                dss.sensor = "TEMP";
                dss.unit = "C";
                dss.unitCode = 0;
                dss.id = 19001;
                data1.data.Add(dss);
                dss = new BLEJsonSensor();
                dss.code = 1;
                dss.sensor = "RH";
                dss.unit = "%RH";
                dss.unitCode = 3;
                dss.id = 19001;
                data1.data.Add(dss);
                dss = new BLEJsonSensor();
                dss.code = 3;
                dss.sensor = "CO";
                dss.unit = "ppm";
                dss.unitCode = 4;
                dss.id = 19002;
                data1.data.Add(dss);
                _simdata.devices.Add(data1);

                BLEJson data2 = new BLEJson();
                data2.battery = "LOW";
                data2.comID = "-1";
                data2.generator = "DSII";
                data2.serialNumber = "09-1902";
                data2.stationID = "Test2";
                data2.status = "OK";
                data2.version = 1.0f;
                data2.token = "";
                data2.timeStamp = DateTime.UtcNow.ToString("o");

                dss = new BLEJsonSensor();
                dss.code = 0;
                dss.sensor = "TEMP";
                dss.unit = "C";
                dss.unitCode = 0;
                dss.id = 19003;
                data2.data.Add(dss);
                dss = new BLEJsonSensor();
                dss.code = 1;
                dss.sensor = "RH";
                dss.unit = "%RH";
                dss.unitCode = 3;
                dss.id = 19003;
                data2.data.Add(dss);
                dss = new BLEJsonSensor();
                dss.code = 4;
                dss.sensor = "CO2";
                dss.unit = "ppm";
                dss.unitCode = 4;
                dss.id = 19004;
                data2.data.Add(dss);


                _simdata.devices.Add(data2);
            }
            // On every call, refreshes both devices' timestamps and their uptime in seconds since
            // the first call, then copies the current values into the sensor data.
            if (_simdata != null)
            {
                TimeSpan diff = DateTime.UtcNow - _simstartedat;
                _simdata.devices[0].timeStamp = DateTime.UtcNow.ToString("o");
                _simdata.devices[1].timeStamp = DateTime.UtcNow.ToString("o");

                _simdata.devices[0].uptime = diff.TotalSeconds.ToString();
                _simdata.devices[1].uptime = diff.TotalSeconds.ToString();

                _simdata.devices[0].data[0].value = _simtemp;
                _simdata.devices[0].data[1].value = _simrh;
                _simdata.devices[1].data[0].value = _simtemp;
                _simdata.devices[1].data[1].value = _simrh;
                _simdata.devices[0].data[2].value = _simco;
                _simdata.devices[1].data[2].value = _simco2;

                // The values drift per call, not per unit of time. After 10 reads, temperature is
                // 20.21, RH is 11.02, CO2 is 380 and CO is 0.1.
                _simco2 += 1.0f;
                _simco += 0.01f;
                _simrh += 0.002f;
                _simtemp += 0.021f;

                lock (_lock)
                {
                    TheJSON = Newtonsoft.Json.JsonConvert.SerializeObject(_simdata);
                }
            }
        }



        #region ACTION_EXECUTION

        // A COMMON ACTION EXECUTION
        private bool DoExecuteCommand(DSIIBLE device, OutboundCommandType oc, byte[] payload)
        {
            // The timestamp is taken before dispatch, so the 8100 ms timeout includes the time the
            // device call spends sending.
            _commandSentAt = DateTime.Now;
            if (oc == OutboundCommandType.DSIIPing)
            {
                return device.DSIIPing();
            }
            else
            {
                if (oc == OutboundCommandType.LocalPing)
                {
                    return device.LocalPing();
                }
                else
                {
                    if (oc == OutboundCommandType.PowerDown)
                    {
                        return device.PowerDown();
                    }
                    else
                    {
                        if (oc == OutboundCommandType.ReadBytes)
                        {
                            // ReadBytes sends _commandPayload, which is the same array the worker
                            // passes in as payload.
                            if (device.ReadBytes(_commandPayload) == true)
                            {
                                return true;
                            }
                            else
                            {
                                return false;
                            }
                        }
                    }
                }
            }
            // WriteBytes, and any other type not handled above, returns false. The worker then
            // resets the mode to Idle without recording a response.
            return false;
        }

        #endregion



        //////////////////////  PUBLIC METHODS



        public bool Command_DSIIPing( ProbeSerialNumber target)
        {
            // Queues a DSIIPing for the first connected device whose serial number matches. It
            // returns immediately, and the caller reads CommandResponse later.
            for (int i = 0; i < _devices.Count; i++)
            {
                if (_devices[i].IsConnected == true )
                {
                    if (_devices[i].SerialNumber.IsSame(target) == true)
                    {
                        _commandMode = CommandMode.Sending;
                        _CommandServerID = _devices[i].FoundServerID;
                        _outboundCommand = OutboundCommandType.DSIIPing;
                        _CommandResponse = CommandResponseType.None; // Reset
                        return true;
                    }
                }
            }
            return false;
        }



        /// <summary>
        /// Same matching rule as Command_DSIIPing, but queues a LocalPing.
        /// </summary>
        protected bool Command_LocalPing( ProbeSerialNumber target )
        {
            for (int i = 0; i < _devices.Count; i++)
            {
                if (_devices[i].IsConnected == true)
                {
                    if (_devices[i].SerialNumber.IsSame(target) == true)
                    {
                        _commandMode = CommandMode.Sending;
                        _CommandServerID = _devices[i].FoundServerID;
                        _outboundCommand = OutboundCommandType.LocalPing;
                        _CommandResponse = CommandResponseType.None; // Reset
                        return true;
                    }
                }
            }
            return false;
        }


        /// <summary>
        /// Same matching rule as Command_DSIIPing, but queues a PowerDown.
        /// </summary>
        protected bool Command_PowerDown( ProbeSerialNumber target )
        {
            for (int i = 0; i < _devices.Count; i++)
            {
                if (_devices[i].IsConnected == true)
                {
                    if (_devices[i].SerialNumber.IsSame(target) == true)
                    {
                        _commandMode = CommandMode.Sending;
                        _CommandServerID = _devices[i].FoundServerID;
                        _outboundCommand = OutboundCommandType.PowerDown;
                        _CommandResponse = CommandResponseType.None; // Reset
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Queues a ReadBytes for the matching connected device. It clears any earlier data reply
        /// and copies the payload.
        /// </summary>
        protected bool Command_ReadBytes( ProbeSerialNumber target, byte[] payload )
        {
            for (int i = 0; i < _devices.Count; i++)
            {
                if (_devices[i].IsConnected == true)
                {
                    if (_devices[i].SerialNumber.IsSame(target) == true)
                    {
                        _commandMode = CommandMode.Sending;
                        _CommandServerID = _devices[i].FoundServerID;
                        _outboundCommand = OutboundCommandType.ReadBytes;
                        _CommandResponse = CommandResponseType.None; // Reset
                        _ResponsePayload = null;
                        // A null payload leaves the previous _commandPayload unchanged.
                        if (payload != null)
                        {
                            _commandPayload = new byte[payload.Length];
                            for (int j = 0; j < payload.Length; j++)
                            {
                                _commandPayload[j] = payload[j];
                            }
                        }


                        return true;
                    }
                }
            }
            return false;
        }


        /// <summary>
        /// Serial numbers of the connected devices that pass IsValid, in pool order. Returns null
        /// when there are none or when an exception occurs.
        /// </summary>
        public ProbeSerialNumber[] ConnectedDevices
        {
            get
            {
                try
                {
                    ArrayList result = new ArrayList();
                    for (int i = 0; i < _devices.Count; i++)
                    {
                        if (_devices[i].IsConnected == true && _devices[i].SerialNumber.IsValid() == true)
                        {
                            result.Add(_devices[i].SerialNumber);
                        }
                    }
                    if (result.Count == 0)
                    {
                        return null;
                    }
                    ProbeSerialNumber[] arr = new ProbeSerialNumber[result.Count];
                    for (int i = 0; i < result.Count; i++)
                    {
                        arr[i] = (ProbeSerialNumber)result[i];
                    }

                    return arr;
                }
                catch
                {
                }
                return null;
            }
        }


        /// <summary>
        /// Returns the GWSerialNum of each sensor channel 0 to NumberOfSensors-1 for the matching
        /// device. Returns null when no device matches or when any channel read throws.
        /// </summary>
        public long[] GetSensorSerialNumbers(ProbeSerialNumber target)
        {
            try
            {
                for (int i = 0; i < _devices.Count; i++)
                {
                    if (_devices[i].IsConnected == true && _devices[i].SerialNumber.IsValid() == true)
                    {
                        if (_devices[i].SerialNumber.IsSame(target))
                        {
                            int num = _devices[i].NumberOfSensors;
                            long[] arr = new long[num];

                            for (int j = 0; j < num; j++)
                            {
                                BLEDataSet r = _devices[i].GetChannelData(j);
                                arr[j] = r.GWSerialNum;
                              }
                            return arr;
                        }
                    }
                }
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// Returns the Sensor code of each channel of the matching device, reading the channels the
        /// same way as GetSensorSerialNumbers, with null on no match or an exception.
        /// </summary>
        public int[] GetSensorCodes(ProbeSerialNumber target)
        {
            try
            {
                for (int i = 0; i < _devices.Count; i++)
                {
                    if (_devices[i].IsConnected == true && _devices[i].SerialNumber.IsValid() == true)
                    {
                        if (_devices[i].SerialNumber.IsSame(target))
                        {
                            int num = _devices[i].NumberOfSensors;
                            int[] arr = new int[num];

                            for (int j = 0; j < num; j++)
                            {
                                BLEDataSet r = _devices[i].GetChannelData(j);
                                arr[j] = r.Sensor;
                            }
                            return arr;
                        }
                    }
                }
            }
            catch
            {
            }

            return null;
        }



        // FALSE RETURN IF TIMES OUT, NAK OR ERROR
        public bool CommandAndResponse( OutboundCommandType comm, ProbeSerialNumber target, byte[] payload, out byte[] response, out CommandResponseType comresponse)
        {
            // Queues a command and blocks the calling thread until the worker records a result. It
            // returns true only for ACK, or for ACKnDATA with the reply bytes after the first one.
            // The worker thread must be running.
            comresponse = CommandResponseType.None;
            response = null;
            try
            {
                // Without the worker thread nothing would ever set _CommandResponse, so the call
                // fails at once.
                if (_threadrunning == false)
                {
                    return false;
                }
                bool found = false;
                for (int i = 0; i < _devices.Count; i++)
                {
                    if (_devices[i].IsConnected == true)
                    {
                        if (_devices[i].SerialNumber.IsSame(target))
                        {
                            _CommandServerID = _devices[i].FoundServerID;
                            _outboundCommand = comm;
                            _CommandResponse = CommandResponseType.None; // Reset

                            _ResponsePayload = null;
                            if (payload != null)
                            {
                                _commandPayload = new byte[payload.Length];
                                for (int j = 0; j < payload.Length; j++)
                                {
                                    _commandPayload[j] = payload[j];
                                }
                            }

                            _commandMode = CommandMode.Sending;
                            found = true;
                            break;
                        }
                    }
                }
                if (found == false)
                {
                    return false;
                }

                // The loop sleeps at most 999 times for 10 ms each, about 10 seconds. The worker's
                // 8.1 second timeout normally ends the wait first.
                int counter = 1000;        // 10 seconds
                while (_CommandResponse == CommandResponseType.None && --counter > 0)
                {
                    Thread.Sleep(10);
                }

                // The counter reaches 0 only when the wait ran out with no result, because a
                // result stops the loop before the decrement.
                if (counter == 0)
                {
                    comresponse = CommandResponseType.Timeout;
                    return false;
                }
                comresponse = _CommandResponse;

                if (_CommandResponse == CommandResponseType.Timeout)
                {
                    return false;
                }
                if (_CommandResponse == CommandResponseType.None)
                {
                    return false;
                }
                if (_CommandResponse == CommandResponseType.NAK)
                {
                    return false;
                }
                if (_CommandResponse == CommandResponseType.Error)
                {
                    return false;
                }
                if (_CommandResponse == CommandResponseType.ACK)
                {
                    return true;
                }
                if (_CommandResponse == CommandResponseType.ACKnDATA)
                {

                    // Drops the first byte of the stored reply. If no reply was stored, the access
                    // throws, the catch sets comresponse to None and the call returns false.
                    response = new byte[_ResponsePayload.Length - 1];
                    for (int i = 1; i < _ResponsePayload.Length; i++)
                    {
                        response[i - 1] = _ResponsePayload[i];
                    }
                    return true;
                }
            }
            catch
            {
                comresponse = CommandResponseType.None;
            }

            return false;
        }


        /// <summary>
        /// Returns the matching device's current logger control ID. The command queue is not used.
        /// </summary>
        public bool GetDownloadDataNDX( ProbeSerialNumber target, out byte ndx )
        {
            ndx = 0;
            try
            {
                if (_threadrunning == false)
                {
                    return false;
                }
                for (int i = 0; i < _devices.Count; i++)
                {
                    if (_devices[i].IsConnected == true)
                    {
                        if (_devices[i].SerialNumber.IsSame(target))
                        {
                            ndx = _devices[i].GetCurrentLoggerControlID();
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }
            return false;
        }


        /// <summary>
        /// Reads logger data straight from the matching device, bypassing the command queue.
        /// response starts as an empty array, so it is not null when no device matches or the
        /// thread is not running.
        /// </summary>
        public bool GetDownloadData( ProbeSerialNumber target, out byte[] response )
        {
            response = new byte[0];
            try
            {
                if (_threadrunning == false)
                {
                    return false;
                }
                for (int i = 0; i < _devices.Count; i++)
                {
                    if (_devices[i].IsConnected == true )
                    {
                        if (_devices[i].SerialNumber.IsSame(target) == true)
                        {
                            _devices[i].GetLoggerData(out response);
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }
            return false;
        }



        /// <summary>
        /// Same lookup as GetDownloadData, but fetches one chunk of logger data.
        /// </summary>
        public bool GetDownloadChunkData(ProbeSerialNumber target, out byte[] response)
        {
            response = new byte[0];
            try
            {
                if (_threadrunning == false)
                {
                    return false;
                }
                for (int i = 0; i < _devices.Count; i++)
                {
                    if (_devices[i].IsConnected == true)
                    {
                        if (_devices[i].SerialNumber.IsSame(target))
                        {
                            _devices[i].GetChunkLoggerData(out response);
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Sends a logger command directly, using a fresh control ID from GetNextLoggerControlID on
        /// each call.
        /// </summary>
        public bool SendSimpleLoggerCommand( ProbeSerialNumber target, byte cmd, int index)
        {
            try
            {
                // The cast keeps only the low byte. In C#'s default unchecked context, an index of
                // 300 becomes 44.
                byte idx = (byte)index;
                if (_threadrunning == false)
                {
                    return false;
                }
                for (int i = 0; i < _devices.Count; i++)
                {
                    if (_devices[i].IsConnected == true)
                    {
                        if (_devices[i].SerialNumber.IsSame(target))
                        {
                            _devices[i].SendSimpleLoggerCommand( cmd, _devices[i].GetNextLoggerControlID(), idx);
                            return true;
                        }
                    }
                }
            }
            catch
            {
            }
            return false;
        }
    }
}
