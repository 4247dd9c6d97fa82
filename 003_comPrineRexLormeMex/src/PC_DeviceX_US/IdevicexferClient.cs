namespace com.PrineRex.LormeMex.PC_DeviceX_US {
    using System.Diagnostics;
    using System.ServiceModel;


    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class IdevicexferClient : System.ServiceModel.ClientBase<Idevicexfer>, Idevicexfer {
        
        public IdevicexferClient() {
        }
        
        public IdevicexferClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public IdevicexferClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IdevicexferClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public IdevicexferClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public bool ProcessDataForDevice(string useremail, string deviceID) {
            return base.Channel.ProcessDataForDevice(useremail, deviceID);
        }
        
        public bool ProcessFile(string useremail, string PID) {
            return base.Channel.ProcessFile(useremail, PID);
        }
        
        public bool ValidateUser(string useremail) {
            return base.Channel.ValidateUser(useremail);
        }
        
        public bool UpdateDeviceLocations(string useremail, string deviceID, int appenddata, string locationdata) {
            return base.Channel.UpdateDeviceLocations(useremail, deviceID, appenddata, locationdata);
        }
        
        public string GetFTPInfo(string useremail, string deviceID) {
            return base.Channel.GetFTPInfo(useremail, deviceID);
        }
        
        public int DeviceCheckIn(string useremail, string deviceID, int status, int batterystatus, string latestreadings) {
            return base.Channel.DeviceCheckIn(useremail, deviceID, status, batterystatus, latestreadings);
        }
        
        public bool GetPendingCommand(out int commandid, out string command, string useremail, string deviceID) {
            return base.Channel.GetPendingCommand(out commandid, out command, useremail, deviceID);
        }
        
        public bool RespondToCommand(string useremail, string deviceID, int commandID, string response) {
            return base.Channel.RespondToCommand(useremail, deviceID, commandID, response);
        }
        
        public bool RegisterDevice(string useremail, string deviceSerial, string devicetype, string devicename) {
            return base.Channel.RegisterDevice(useremail, deviceSerial, devicetype, devicename);
        }
        
        public string CheckAndRegisterDevice(string useremail, string deviceSerial, string devicetype, string devicename) {
            return base.Channel.CheckAndRegisterDevice(useremail, deviceSerial, devicetype, devicename);
        }
        
        public string GetProjectListing(string useremail) {
            return base.Channel.GetProjectListing(useremail);
        }
        
        public string GetFTPOutboundInfo(string useremail, string password) {
            return base.Channel.GetFTPOutboundInfo(useremail, password);
        }
        
        public bool RequestFile(string PID) {
            return base.Channel.RequestFile(PID);
        }
        
        public void AckFileReceipt(string PID) {
            base.Channel.AckFileReceipt(PID);
        }
        
        public string Ping() {
            return base.Channel.Ping();
        }
        
        public bool UpdateDeviceCalibration(string useremail, string deviceIDStr, int appenddata, string caldata) {
            return base.Channel.UpdateDeviceCalibration(useremail, deviceIDStr, appenddata, caldata);
        }
        
        public string ProcessAlerts() {
            return base.Channel.ProcessAlerts();
        }
        
        public string SendLogData(string useremail, string PIDIn, string readingchunk, int chunktype) {
            return base.Channel.SendLogData(useremail, PIDIn, readingchunk, chunktype);
        }
        
        public string SendNoteData(string useremail, string PIDIn, string localname, byte[] datachunk, int chunktype) {
            return base.Channel.SendNoteData(useremail, PIDIn, localname, datachunk, chunktype);
        }

        public int PreparePackageFile(string useremail, string password, string PID)
        {
            return base.Channel.PreparePackageFile(useremail, password, PID);
        }

        public byte[] GetPackage(string PID, int packagenumber)
        {
            return base.Channel.GetPackage(PID, packagenumber);
        }

        public bool DoChronJobs(string useremail)
        {
            return base.Channel.DoChronJobs(useremail);
        }

    }
}
