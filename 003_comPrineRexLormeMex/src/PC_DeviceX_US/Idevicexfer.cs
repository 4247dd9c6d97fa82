namespace com.PrineRex.LormeMex.PC_DeviceX_US {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="PC_DeviceX_US.Idevicexfer")]
    public interface Idevicexfer {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/ProcessDataForDevice", ReplyAction="http://tempuri.org/Idevicexfer/ProcessDataForDeviceResponse")]
        bool ProcessDataForDevice(string useremail, string deviceID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/ProcessFile", ReplyAction="http://tempuri.org/Idevicexfer/ProcessFileResponse")]
        bool ProcessFile(string useremail, string PID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/ValidateUser", ReplyAction="http://tempuri.org/Idevicexfer/ValidateUserResponse")]
        bool ValidateUser(string useremail);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/UpdateDeviceLocations", ReplyAction="http://tempuri.org/Idevicexfer/UpdateDeviceLocationsResponse")]
        bool UpdateDeviceLocations(string useremail, string deviceID, int appenddata, string locationdata);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/GetFTPInfo", ReplyAction="http://tempuri.org/Idevicexfer/GetFTPInfoResponse")]
        string GetFTPInfo(string useremail, string deviceID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/DeviceCheckIn", ReplyAction="http://tempuri.org/Idevicexfer/DeviceCheckInResponse")]
        int DeviceCheckIn(string useremail, string deviceID, int status, int batterystatus, string latestreadings);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/GetPendingCommand", ReplyAction="http://tempuri.org/Idevicexfer/GetPendingCommandResponse")]
        bool GetPendingCommand(out int commandid, out string command, string useremail, string deviceID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/RespondToCommand", ReplyAction="http://tempuri.org/Idevicexfer/RespondToCommandResponse")]
        bool RespondToCommand(string useremail, string deviceID, int commandID, string response);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/RegisterDevice", ReplyAction="http://tempuri.org/Idevicexfer/RegisterDeviceResponse")]
        bool RegisterDevice(string useremail, string deviceSerial, string devicetype, string devicename);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/CheckAndRegisterDevice", ReplyAction="http://tempuri.org/Idevicexfer/CheckAndRegisterDeviceResponse")]
        string CheckAndRegisterDevice(string useremail, string deviceSerial, string devicetype, string devicename);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/GetProjectListing", ReplyAction="http://tempuri.org/Idevicexfer/GetProjectListingResponse")]
        string GetProjectListing(string useremail);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/GetFTPOutboundInfo", ReplyAction="http://tempuri.org/Idevicexfer/GetFTPOutboundInfoResponse")]
        string GetFTPOutboundInfo(string useremail, string password);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/RequestFile", ReplyAction="http://tempuri.org/Idevicexfer/RequestFileResponse")]
        bool RequestFile(string PID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/AckFileReceipt", ReplyAction="http://tempuri.org/Idevicexfer/AckFileReceiptResponse")]
        void AckFileReceipt(string PID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/Ping", ReplyAction="http://tempuri.org/Idevicexfer/PingResponse")]
        string Ping();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/UpdateDeviceCalibration", ReplyAction="http://tempuri.org/Idevicexfer/UpdateDeviceCalibrationResponse")]
        bool UpdateDeviceCalibration(string useremail, string deviceIDStr, int appenddata, string caldata);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/ProcessAlerts", ReplyAction="http://tempuri.org/Idevicexfer/ProcessAlertsResponse")]
        string ProcessAlerts();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/SendLogData", ReplyAction="http://tempuri.org/Idevicexfer/SendLogDataResponse")]
        string SendLogData(string useremail, string PIDIn, string readingchunk, int chunktype);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/SendNoteData", ReplyAction="http://tempuri.org/Idevicexfer/SendNoteDataResponse")]
        string SendNoteData(string useremail, string PIDIn, string localname, byte[] datachunk, int chunktype);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/PreparePackageFile", ReplyAction="http://tempuri.org/Idevicexfer/PreparePackageFileResponse")]
        int PreparePackageFile(string useremail, string password, string PID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/GetPackage", ReplyAction="http://tempuri.org/Idevicexfer/GetPackageResponse")]
        byte[] GetPackage(string PID, int packagenumber);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/Idevicexfer/DoChronJobs", ReplyAction="http://tempuri.org/Idevicexfer/DoChronJobsResponse")]
        bool DoChronJobs(string useremail);
    }
}
