// Stand-in for UsbLibrary's UsbHidPort (USB HID device component): the members VELLENO calls.
// A plain device stand-in: no device is ever attached, so SpecifiedDevice stays null and no
// arrival, removal or data event is raised by the port itself. A test may set SpecifiedDevice to
// a device of its own.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace UsbLibrary
{
    public class DataRecievedEventArgs : EventArgs
    {
        public byte[] data;
        public DataRecievedEventArgs(byte[] data) { this.data = data; }
    }

    public delegate void DataRecievedEventHandler(object sender, DataRecievedEventArgs args);

    /// <summary>The attached device matching VendorId and ProductId.</summary>
    public class SpecifiedDevice
    {
        public virtual void SendData(byte[] data) { }
    }

    public class UsbHidPort : Component
    {
        public UsbHidPort() { }
        public UsbHidPort(IContainer container) { container?.Add(this); }

        public int VendorId { get; set; }
        public int ProductId { get; set; }
        public SpecifiedDevice SpecifiedDevice { get; set; }

        public event EventHandler OnSpecifiedDeviceArrived;
        public event EventHandler OnSpecifiedDeviceRemoved;
        public event EventHandler OnDeviceArrived;
        public event EventHandler OnDeviceRemoved;
        public event EventHandler OnDataSend;
        public event DataRecievedEventHandler OnDataRecieved;

        /// <summary>Device notifications are a Windows feature; there is nothing to register here.</summary>
        public void RegisterHandle(IntPtr handle) { }

        /// <summary>No device notifications arrive, so no window message is of interest.</summary>
        public void ParseMessages(ref Message m) { }
    }
}
