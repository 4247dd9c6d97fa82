// Stand-in for nsoftware.IPWorksBLE.Bleclient (the IPWorks BLE component, part 012, which is left out of the build).
// A plain device stand-in with only the members 002 DSIIBLE calls: no Bluetooth adapter is reached here, so scanning
// finds no device, and no runtime licence key is accepted (the key set is never taken as valid).
using System;

namespace nsoftware.IPWorksBLE
{
    public class IPWorksBLEException : Exception
    {
        public IPWorksBLEException(int code, string message) : base(message) { Code = code; }
        public int Code { get; private set; }
    }

    public delegate void OnAdvertisementHandler(object sender, BleclientAdvertisementEventArgs e);
    public delegate void OnConnectedHandler(object sender, BleclientConnectedEventArgs e);
    public delegate void OnDisconnectedHandler(object sender, BleclientDisconnectedEventArgs e);
    public delegate void OnDiscoveredHandler(object sender, BleclientDiscoveredEventArgs e);
    public delegate void OnErrorHandler(object sender, BleclientErrorEventArgs e);
    public delegate void OnLogHandler(object sender, BleclientLogEventArgs e);
    public delegate void OnWriteResponseHandler(object sender, BleclientWriteResponseEventArgs e);

    public class BleclientAdvertisementEventArgs : EventArgs
    {
        public string ServerId { get; set; } = "";
        public string ServiceUuids { get; set; } = "";
        public bool IsConnectable { get; set; }
    }
    public class BleclientConnectedEventArgs : EventArgs { public int StatusCode { get; set; } public string Description { get; set; } = ""; }
    public class BleclientDisconnectedEventArgs : EventArgs { public int StatusCode { get; set; } public string Description { get; set; } = ""; }
    public class BleclientDiscoveredEventArgs : EventArgs
    {
        public string ServiceId { get; set; } = "";
        public string CharacteristicId { get; set; } = "";
        public string DescriptorId { get; set; } = "";
        public string Uuid { get; set; } = "";
        public string Description { get; set; } = "";
    }
    public class BleclientErrorEventArgs : EventArgs { public int ErrorCode { get; set; } public string Description { get; set; } = ""; }
    public class BleclientLogEventArgs : EventArgs { public int LogLevel { get; set; } public string Message { get; set; } = ""; public string LogType { get; set; } = ""; }
    public class BleclientWriteResponseEventArgs : EventArgs { public string ServiceId { get; set; } = ""; public string CharacteristicId { get; set; } = ""; public string DescriptorId { get; set; } = ""; public string Uuid { get; set; } = ""; public string Description { get; set; } = ""; }

    public class Bleclient : System.ComponentModel.Component
    {
        public event OnAdvertisementHandler OnAdvertisement;
        public event OnConnectedHandler OnConnected;
        public event OnDiscoveredHandler OnDiscovered;
        public event OnDisconnectedHandler OnDisconnected;
        public event OnErrorHandler OnError;
        public event OnLogHandler OnLog;
        public event OnWriteResponseHandler OnWriteResponse;

        // No runtime key is accepted: the value set is dropped and reads back empty.
        public string RuntimeLicense { get { return ""; } set { } }
        public bool ActiveScanning { get; set; }
        public int Timeout { get; set; } = 60;
        public bool Scanning { get; private set; }

        /// <summary>
        /// Config ignores its setting and returns an empty string in this stub, unlike the IPWorks
        /// component, which applies the configuration setting given or returns its current value.
        /// </summary>
        public string Config(string configurationString) { return ""; }

        public void StartScanning(string serviceUuids)
        {
            // No adapter here: the scan starts and no advertisement ever arrives.
            Scanning = true;
            OnLog?.Invoke(this, new BleclientLogEventArgs { LogLevel = 1, Message = "No Bluetooth LE adapter: no device found." });
        }

        public void StopScanning() { Scanning = false; }

        /// <summary>
        /// Connect and the other device operations below always throw an IPWorksBLEException with
        /// code 601 in this stub, while the IPWorks component connects to the given server and then
        /// reads, writes and discovers on it.
        /// </summary>
        public void Connect(string serverId) { throw NoDevice(); }
        public void Disconnect() { }
        public void Discover(string serviceUuids, string characteristicUuids, bool discoverDescriptors, string includedByServiceId) { throw NoDevice(); }
        public byte[] ReadValue(string serviceId, string characteristicId, string descriptorId) { throw NoDevice(); }
        public void WriteValue(string serviceId, string characteristicId, string descriptorId, byte[] value) { throw NoDevice(); }
        public void PostValue(string serviceId, string characteristicId, byte[] value) { throw NoDevice(); }

        static IPWorksBLEException NoDevice() { return new IPWorksBLEException(601, "No device connected."); }
    }
}
