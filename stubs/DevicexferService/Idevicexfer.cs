// Replacement for the PrineRexLive cloud service devicexfer.svc: the server side of the Idevicexfer operations
// LormeMex calls (same contract name, namespace and actions as the client in 003's PC_DeviceX_US).
using System.ServiceModel;

namespace DevicexferService
{
    [ServiceContract(Name = "Idevicexfer", Namespace = "http://tempuri.org/")]
    public interface Idevicexfer
    {
        [OperationContract]
        string GetFTPOutboundInfo(string useremail, string password);

        [OperationContract]
        string GetProjectListing(string useremail);

        [OperationContract]
        bool RequestFile(string PID);

        [OperationContract]
        void AckFileReceipt(string PID);

        [OperationContract]
        int PreparePackageFile(string useremail, string password, string PID);

        [OperationContract]
        byte[] GetPackage(string PID, int packagenumber);
    }
}
