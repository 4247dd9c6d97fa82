/*
 * Wraps a BLE GATT client object so it can be used as a designer component, forwarding each
 * property and method to that inner object and rethrowing its BleException as
 * IPWorksBLEBleclientException. The constructor builds the inner client with a lock object shared
 * with this wrapper, sets a 60-second connect timeout, and then validates a license in one of
 * three ways. The public methods, but not the properties, call RTKCheck before forwarding. The
 * Fire methods build typed event args and raise the matching event, either directly or marshalled
 * through the InvokeThrough context. Exceptions thrown by a handler are routed to the Error event
 * and stored as the inner client's last error.
 */
using System;
using System.ComponentModel;
using nsoftware.IPWorksBLE.Cryptography;

namespace nsoftware.IPWorksBLE {
  /// <summary>
  ///   The BLEClient component is used to connect to a server over BLE and receive advertisements from it.
  /// </summary>
  [DefaultEvent("OnWriteResponse")]
  [LicenseProvider(typeof(nsoftware.IPWorksBLE.BleclientExtraValues))]
  public class Bleclient : System.ComponentModel.Component , IBleComponent {
    /// <summary>
    /// Inner client that does all BLE work. Every property and method forwards to it, and the
    /// constructor passes it this component and syncObj.
    /// </summary>
    private BleGattClient obj;
    /// <summary>
    /// Lock shared with the inner client. InvokeEvent also holds it while it waits for a marshalled
    /// handler to finish.
    /// </summary>
    private object syncObj;
    /// <summary>
    /// Runtime key, set by the constructor or RuntimeLicense and read by RTKCheck, Config and the
    /// license-info query. Null means no key is held.
    /// </summary>
    private string rtk;
    /// <summary>
    /// License returned by LicenseManager.Validate in the constructor's last branch. It stays null
    /// in the other two branches and is released in MyDispose.
    /// </summary>
    private System.ComponentModel.License lob;
    /// <summary>
    /// Static key passed to both LicenseManager.LockContext and UnlockContext; the unlock has to
    /// use the same object as the lock to release it.
    /// </summary>
    private static readonly object licenseManagerLock = new object();
    /// <summary>
    /// Returns httpCtx when it is set, otherwise the result of GetHttpContextBase. Any exception
    /// yields null, so the constructor's branch test can never throw from here.
    /// </summary>
    private static object GetHttpContext() {
      try {
        return httpCtx ?? GetHttpContextBase();
      } catch {
        return null;
      }
    }

    /// <summary>
    /// Always returns null, so GetHttpContext's result depends only on httpCtx.
    /// </summary>
    private static object GetHttpContextBase() {
      return null;
    }

    /// <summary>
    /// The three shorter constructors all chain to the two-argument one, passing null for whatever
    /// they omit.
    /// </summary>
    public Bleclient() : this(null, null) {
    }

    public Bleclient(String rtk) : this(null, rtk) {
    }

    public Bleclient(System.ComponentModel.IContainer container) : this(container, null) {
    }

    /// <summary>
    /// Set only after CheckRuntimeKey returns, so the key check runs at most once per instance, and
    /// a failed check is retried on the next call.
    /// </summary>
    private bool rtk_pass = false;
    /// <summary>
    /// Adds itself to the container first, then creates the inner client, then licenses. The inner
    /// client must exist before any property or method is used.
    /// </summary>
    public Bleclient(System.ComponentModel.IContainer container, string rtk) {
      if (container != null)
        container.Add(this);

      // A BleException from this setup is swallowed, so construction goes on to the licensing step
      // regardless.
      try {
        syncObj = new object();
        obj = new BleGattClient(this, syncObj);
        ((EmptyBytes)obj).SetProductName("IPWorksBLE");
        ((EmptyBytes)obj).SetBuildNumber("9046");
        // Sixty matches the Timeout property's DefaultValue, so the designer treats an untouched
        // component as holding the default and does not serialize it.
        obj.SetConnectTimeout(60);
      } catch (BleException) {
      }

      // An explicit runtime key wins: it is stored and checked at once, so a bad key surfaces from
      // the constructor instead of from the first method call.
      if (rtk != null) {
        this.rtk = rtk;
        RTKCheck();
      }
      else if (GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
        // Locking on the LicenseManager type serializes this temporary swap of the process-wide
        // CurrentContext with any other code that locks the same type.
        lock (typeof(LicenseManager)) {
          LicenseContext oldContext = LicenseManager.CurrentContext;
          try {
            // Installs a runtime license context just for this Validate call; the finally block
            // restores the previous context even if validation throws.
            LicenseManager.CurrentContext = new RuntimeLicenseContext();
            // Prevents other code from changing CurrentContext until UnlockContext is called with
            // the same key in the finally block.
            LicenseManager.LockContext(licenseManagerLock);
            // The returned license is discarded and any exception is caught, so in this branch lob
            // stays null and construction never fails on licensing.
            LicenseManager.Validate(typeof(Bleclient), this);
          } catch (Exception) {
          } finally {
            LicenseManager.UnlockContext(licenseManagerLock);
            LicenseManager.CurrentContext = oldContext;
          }
        }
      }
      else {
        // LicenseManager.Validate throws a LicenseException when no valid license is found, so in
        // this branch the constructor fails. The license it returns is kept in lob for disposal.
        lob = LicenseManager.Validate(typeof(Bleclient), this);
      }
    }


    [Editor("nsoftware.IPWorksBLE.AboutBleclientTypeEditor, nsoftware.IPWorksBLE.Design, Version=22.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf",
      "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
    [Description("Information about the component. Click to visit the product web page.")]
    [DefaultValue("IPWorks BLE 2022 - www.nsoftware.example")]
    [ParenthesizePropertyName(true)]
    public string About {
      // The getter always returns a fixed string and the setter ignores its value, so the property
      // grid can show it while assignments change nothing.
      get { return "IPWorks BLE 2022 [Build 9046]"; }
      set { }
    }


 #region Runtime License
    
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Category("BLEClient")]
    [DefaultValue("")]
    [Description("Runtime license key (derived automatically from the development license).")]
    public string RuntimeLicense {
      // A stored non-empty key is returned as is. Otherwise a key is requested from LicenseHelper
      // and cached in rtk, so later reads skip the lookup.
      get {
        if (rtk != null && rtk.Length > 0) return rtk;
        try {
          // Out value for GetRuntimeKey; it is not read afterwards.
          int f = 0;
          rtk = LicenseHelper.GetRuntimeKey(40, typeof(Bleclient), ref f);
        } catch (System.Exception) {}

        // A failed or null lookup reads as an empty string rather than null.
        return rtk ?? "";
      }
      // Null and empty values are ignored, so they never clear a stored key. For example, setting
      // "-" first stores "-" in the branch below and then replaces it with null.
      set {
        if (value != null && value.Length > 0) {
          rtk = value;
        }

        // "-" clears the stored key
        if (value == "-") rtk = null;
      }
    }

    /// <summary>
    /// Called at the start of every public method. After the first successful check it is only a
    /// flag test.
    /// </summary>
    private void RTKCheck() {
      if (!rtk_pass) {
        LicenseHelper.CheckRuntimeKey(40, typeof(Bleclient), rtk);
        rtk_pass = true;
      }
    }
    

    #endregion
    /// <summary>
    /// Static slot that GetHttpContext returns ahead of GetHttpContextBase. It is null as
    /// initialized here.
    /// </summary>
    private static object httpCtx = null;


    /// <summary>
    /// Releases the license and then the inner client. lob is nulled so a second call skips it; obj
    /// is left assigned.
    /// </summary>
    private void MyDispose() {
      if (lob != null) {
        lob.Dispose();
        lob = null;
      }
      if (obj != null)
        obj.Dispose();
    }


    /// <summary>
    /// The finally block makes sure the base Component disposal, which removes the component from
    /// its site, runs even if MyDispose throws.
    /// </summary>
    protected override void Dispose(bool disposing) {
      try {
        MyDispose();
      }
      finally {
        base.Dispose(disposing);
      }
    }


    /// <summary>Fired when an advertisement packet is received during scanning.</summary>
    [Description("Fired when an advertisement packet is received during scanning.")]
    public event OnAdvertisementHandler OnAdvertisement;
    /// <summary>
    /// Raises OnAdvertisement with one scan result. When there are no subscribers, no args object
    /// is built. If InvokeThrough holds a context other than the current thread's, the handler is
    /// posted there and this call blocks until it finishes; otherwise it runs directly on the
    /// calling thread. An exception from a directly run handler is wrapped with code -1, reported
    /// through OnError, and then stored as the inner client's last error. The Fire methods below
    /// follow the same shape.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireAdvertisement(string serverId, string name, int RSSI, int txPower, string serviceUuids, string servicesWithData, string solicitedServiceUuids, int manufacturerCompanyId, byte[] manufacturerData, bool isConnectable, bool isScanResponse) {
      if (OnAdvertisement != null) {
        BleclientAdvertisementEventArgs e = new BleclientAdvertisementEventArgs();
        // Charset comes from the inner client at the moment of firing, so the args use the same
        // charset the client has configured.
        e.Charset = obj.GetCharset();
        e._ServerId = serverId;
        e._Name = name;
        e._RSSI = RSSI;
        e._TxPower = txPower;
        e._ServiceUuids = serviceUuids;
        e._ServicesWithData = servicesWithData;
        e._SolicitedServiceUuids = solicitedServiceUuids;
        e._ManufacturerCompanyId = manufacturerCompanyId;
        // The byte array is stored by reference in the B-suffixed field; the args object does not
        // copy it.
        e._ManufacturerDataB = manufacturerData;
        e._IsConnectable = isConnectable;
        e._IsScanResponse = isScanResponse;
        try {
          // The comparison with SynchronizationContext.Current matters: posting to the current
          // thread's own context and then waiting for completion would wait on the very thread
          // that has to run the callback.
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnAdvertisement, e);
          }
          else OnAdvertisement(this, e);
        }        
       catch(System.Exception ex) {
        // A handler run through InvokeEvent executes inside the posted callback, so its exceptions
        // arise on the context's thread and do not reach this catch. Only direct calls and
        // failures of Post itself land here.
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Advertisement event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired immediately after a connection to a remote device completes (or fails).</summary>
    [Description("Fired immediately after a connection to a remote device completes (or fails).")]
    public event OnConnectedHandler OnConnected;
    /// <summary>
    /// Same pattern as FireAdvertisement, carrying a status code and description for the connection
    /// attempt.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireConnected(int statusCode, string description) {
      if (OnConnected != null) {
        BleclientConnectedEventArgs e = new BleclientConnectedEventArgs();
        e.Charset = obj.GetCharset();
        e._StatusCode = statusCode;
        e._Description = description;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnConnected, e);
          }
          else OnConnected(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Connected event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the component has been disconnected from the remote device.</summary>
    [Description("Fired when the component has been disconnected from the remote device.")]
    public event OnDisconnectedHandler OnDisconnected;
    /// <summary>
    /// Same pattern as FireAdvertisement, carrying a status code and description for the
    /// disconnection.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireDisconnected(int statusCode, string description) {
      if (OnDisconnected != null) {
        BleclientDisconnectedEventArgs e = new BleclientDisconnectedEventArgs();
        e.Charset = obj.GetCharset();
        e._StatusCode = statusCode;
        e._Description = description;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnDisconnected, e);
          }
          else OnDisconnected(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Disconnected event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the component discovers a service, characteristic, or descriptor.</summary>
    [Description("Fired when the component discovers a service, characteristic, or descriptor.")]
    public event OnDiscoveredHandler OnDiscovered;
    /// <summary>
    /// Same pattern as FireAdvertisement. Which of the service, characteristic and descriptor ids
    /// apply is distinguished by the gattType value the caller passes in.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireDiscovered(int gattType, string serviceId, string characteristicId, string descriptorId, string uuid, string description) {
      if (OnDiscovered != null) {
        BleclientDiscoveredEventArgs e = new BleclientDiscoveredEventArgs();
        e.Charset = obj.GetCharset();
        e._GattType = gattType;
        e._ServiceId = serviceId;
        e._CharacteristicId = characteristicId;
        e._DescriptorId = descriptorId;
        e._Uuid = uuid;
        e._Description = description;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnDiscovered, e);
          }
          else OnDiscovered(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Discovered event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when information is available about errors during data delivery.</summary>
    [Description("Fired when information is available about errors during data delivery.")]
    public event OnErrorHandler OnError;
    /// <summary>
    /// Unlike the other Fire methods, its catch does not call ReportEventError, so a failing Error
    /// handler is not re-entered by its own failure. The exception is only stored as the last
    /// error.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireError(int errorCode, string description) {
      if (OnError != null) {
        BleclientErrorEventArgs e = new BleclientErrorEventArgs();
        e.Charset = obj.GetCharset();
        e._ErrorCode = errorCode;
        e._Description = description;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnError, e);
          }
          else OnError(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fires once for each log message.</summary>
    [Description("Fires once for each log message.")]
    public event OnLogHandler OnLog;
    /// <summary>
    /// Same pattern as FireAdvertisement, carrying a level, message text and log type.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireLog(int logLevel, string message, string logType) {
      if (OnLog != null) {
        BleclientLogEventArgs e = new BleclientLogEventArgs();
        e.Charset = obj.GetCharset();
        e._LogLevel = logLevel;
        e._Message = message;
        e._LogType = logType;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnLog, e);
          }
          else OnLog(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the currently connected server updates its name or available services.</summary>
    [Description("Fired when the currently connected server updates its name or available services.")]
    public event OnServerUpdateHandler OnServerUpdate;
    /// <summary>
    /// Same pattern as FireAdvertisement, carrying the server's name and the changed-services
    /// string.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireServerUpdate(string name, string changedServices) {
      if (OnServerUpdate != null) {
        BleclientServerUpdateEventArgs e = new BleclientServerUpdateEventArgs();
        e.Charset = obj.GetCharset();
        e._Name = name;
        e._ChangedServices = changedServices;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnServerUpdate, e);
          }
          else OnServerUpdate(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the ServerUpdate event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the component starts scanning.</summary>
    [Description("Fired when the component starts scanning.")]
    public event OnStartScanHandler OnStartScan;
    /// <summary>
    /// Same pattern as FireAdvertisement, carrying the service UUID filter string.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStartScan(string serviceUuids) {
      if (OnStartScan != null) {
        BleclientStartScanEventArgs e = new BleclientStartScanEventArgs();
        e.Charset = obj.GetCharset();
        e._ServiceUuids = serviceUuids;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnStartScan, e);
          }
          else OnStartScan(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the StartScan event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the component stops scanning.</summary>
    [Description("Fired when the component stops scanning.")]
    public event OnStopScanHandler OnStopScan;
    /// <summary>
    /// Same pattern as FireAdvertisement, carrying the error code and description for the stop.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStopScan(int errorCode, string errorDescription) {
      if (OnStopScan != null) {
        BleclientStopScanEventArgs e = new BleclientStopScanEventArgs();
        e.Charset = obj.GetCharset();
        e._ErrorCode = errorCode;
        e._ErrorDescription = errorDescription;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnStopScan, e);
          }
          else OnStopScan(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the StopScan event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the component has successfully subscribed to a characteristic.</summary>
    [Description("Fired when the component has successfully subscribed to a characteristic.")]
    public event OnSubscribedHandler OnSubscribed;
    /// <summary>
    /// Same pattern as FireAdvertisement, carrying the ids, UUID and description of the
    /// characteristic.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSubscribed(string serviceId, string characteristicId, string uuid, string description) {
      if (OnSubscribed != null) {
        BleclientSubscribedEventArgs e = new BleclientSubscribedEventArgs();
        e.Charset = obj.GetCharset();
        e._ServiceId = serviceId;
        e._CharacteristicId = characteristicId;
        e._Uuid = uuid;
        e._Description = description;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnSubscribed, e);
          }
          else OnSubscribed(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Subscribed event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the component has successfully unsubscribed from a characteristic.</summary>
    [Description("Fired when the component has successfully unsubscribed from a characteristic.")]
    public event OnUnsubscribedHandler OnUnsubscribed;
    /// <summary>
    /// Same pattern as FireSubscribed, for the unsubscribe.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireUnsubscribed(string serviceId, string characteristicId, string uuid, string description) {
      if (OnUnsubscribed != null) {
        BleclientUnsubscribedEventArgs e = new BleclientUnsubscribedEventArgs();
        e.Charset = obj.GetCharset();
        e._ServiceId = serviceId;
        e._CharacteristicId = characteristicId;
        e._Uuid = uuid;
        e._Description = description;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnUnsubscribed, e);
          }
          else OnUnsubscribed(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Unsubscribed event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when a characteristic or descriptor value is received from the server.</summary>
    [Description("Fired when a characteristic or descriptor value is received from the server.")]
    public event OnValueHandler OnValue;
    /// <summary>
    /// Same pattern as FireAdvertisement. The received byte array goes into the args by reference.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireValue(string serviceId, string characteristicId, string descriptorId, string uuid, string description, byte[] value) {
      if (OnValue != null) {
        BleclientValueEventArgs e = new BleclientValueEventArgs();
        e.Charset = obj.GetCharset();
        e._ServiceId = serviceId;
        e._CharacteristicId = characteristicId;
        e._DescriptorId = descriptorId;
        e._Uuid = uuid;
        e._Description = description;
        e._ValueB = value;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnValue, e);
          }
          else OnValue(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the Value event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>Fired when the server acknowledges a successful value write request.</summary>
    [Description("Fired when the server acknowledges a successful value write request.")]
    public event OnWriteResponseHandler OnWriteResponse;
    /// <summary>
    /// Same pattern as FireValue, without a value payload.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireWriteResponse(string serviceId, string characteristicId, string descriptorId, string uuid, string description) {
      if (OnWriteResponse != null) {
        BleclientWriteResponseEventArgs e = new BleclientWriteResponseEventArgs();
        e.Charset = obj.GetCharset();
        e._ServiceId = serviceId;
        e._CharacteristicId = characteristicId;
        e._DescriptorId = descriptorId;
        e._Uuid = uuid;
        e._Description = description;
        try {
          if (invoker != null && (invoker != System.Threading.SynchronizationContext.Current)) {
            InvokeEvent(OnWriteResponse, e);
          }
          else OnWriteResponse(this, e);
        }        
       catch(System.Exception ex) {
        BleException handlerError = new BleException(ex, -1, "An unhandled error occurred in the WriteResponse event handler: " + ex.Message);
        ReportEventError(handlerError);
        obj.SetLastError(handlerError);
        }
      }
    }

  
    /// <summary>
    /// Raises OnError directly on the calling thread, without InvokeThrough and without setting
    /// Charset. The Fire methods call it inside their catch before SetLastError, so an exception
    /// thrown here leaves that catch before SetLastError runs.
    /// </summary>
    private void ReportEventError(BleException ce) {
      if (OnError != null) {
        BleclientErrorEventArgs e = new BleclientErrorEventArgs();
        e._ErrorCode = ce.ErrorCode();
        e._Description = ce.ErrorMessage();
        OnError(this, e);
      }
    }

    //The events in this class can fire into the gui thread of a winform af multithreaded applications.
    //Set this to the dispatcherobject or equivalent that can invoke methods across threads.
    private System.Threading.SynchronizationContext invoker;
    /// <summary>
    /// A null context turns marshalling off, so handlers run on whichever thread calls the Fire
    /// method.
    /// </summary>
    [DefaultValue(null), Browsable(true),
     Description("If set to a valid Control, all event calls are synchronized through it.")]
    public System.Threading.SynchronizationContext InvokeThrough {
      get {
      	return this.invoker;
      }
      set { 
        this.invoker = value;
      }
    }

    /// <summary>
    /// Marshals one handler call to the invoker context and blocks until it finishes. It holds
    /// syncObj throughout, posts a callback that invokes the delegate with this component as
    /// sender, and then polls the finished flag, waiting on syncObj in 10 ms slices between checks.
    /// </summary>
    private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
      lock(syncObj) {
      bool finished = false;
          // Post is asynchronous, so the callback's own argument is only the null state passed to
          // it. The delegate and args reach the callback by closure capture.
          this.invoker.Post(new System.Threading.SendOrPostCallback(delegate(object obj) {
              try {
                onEventDelegate.DynamicInvoke(this, onEventArgs);
              } finally {
                // Setting the flag in finally means a throwing handler still releases the waiting
                // loop below.
                finished = true;
              }
          }), null);

          // The loop ends only once the callback has run. If the context never runs it, for
          // example because its thread is blocked, this loop keeps waiting.
          while (!finished) {
            SystemHelper.WaitMonitor(syncObj, 10);
          }
        }
    }

    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    [Description("Gets or sets an object that can be used to synchronize access to this component.")]
    public object SyncRoot {
      // Both directions delegate to the inner client, which holds the actual sync root object.
      get { return ((EmptyBytes)obj).GetSyncRoot(); }
      set { obj.SetSyncRoot(value); }
    }
  
    
    /// <summary>
    ///   Whether to use active scanning.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    [Category("BLEClient")]
    [DefaultValue(false)]
    [Description("Whether to use active scanning.")]
    public bool ActiveScanning {
      // Like every property below, this forwards to obj and rethrows BleException as
      // IPWorksBLEBleclientException wrapping the original. No property calls RTKCheck; only the
      // methods do.
      get {
        try {
          return obj.GetActiveScanning();
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
      set {
        try {
          obj.SetActiveScanning(value);
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   The currently selected characteristic's Id.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    [Category("BLEClient")]
    [DefaultValue("")]
    [Description("The currently selected characteristic's Id.")]
    public string Characteristic {
      // The getter reads through obj.GetPendingBytes. The setter selects by id through
      // SelectCharacteristic, so assigning to this property changes the inner client's selection.
      get {
        try {
          return obj.GetPendingBytes();
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
      set {
        try {
          obj.SelectCharacteristic(value);
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   The characteristics which have been discovered for the currently selected service.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Browsable(false)]
    [Category("BLEClient")]
    [Description("The characteristics which have been discovered for the currently selected service.")]
    public CharacteristicList Characteristics {
      // Each read builds a new CharacteristicList over obj.CaptureMasterThread(), passing false as
      // the second argument where Descriptors and Services pass true.
      get {
        try {
          return new CharacteristicList(obj.CaptureMasterThread(), false);
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   The descriptors which have been discovered for the currently selected characteristic.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(false)]
    [Category("BLEClient")]
    [Description("The descriptors which have been discovered for the currently selected characteristic.")]
    public DescriptorList Descriptors {
      // Each read wraps obj.GetDescriptors() in a new DescriptorList.
      get {
        try {
          return new DescriptorList(obj.GetDescriptors(), true);
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }

    /// <summary>
    ///   Whether or not the component is currently scanning for servers.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    [ReadOnly(true)]
    [Category("BLEClient")]
    [DefaultValue(false)]
    [Description("Whether or not the component is currently scanning for servers.")]
    public bool Scanning {
      // Read-only; it reports obj.IsScanning() at the moment of reading.
      get {
        try {
          return obj.IsScanning();
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   Platform-specific string identifying the currently connected server.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    [ReadOnly(true)]
    [Category("BLEClient")]
    [DefaultValue("")]
    [Description("Platform-specific string identifying the currently connected server.")]
    public string ServerId {
      // Read-only; the value comes from obj.GetUseMasterThread on each read.
      get {
        try {
          return obj.GetUseMasterThread();
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   Local name of the currently connected server.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    [ReadOnly(true)]
    [Category("BLEClient")]
    [DefaultValue("")]
    [Description("Local name of the currently connected server.")]
    public string ServerName {
      // Read-only; the value comes from obj.CloseRecordFile on each read.
      get {
        try {
          return obj.CloseRecordFile();
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   The currently selected service's Id.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    [Category("BLEClient")]
    [DefaultValue("")]
    [Description("The currently selected service's Id.")]
    public string Service {
      // The getter and setter go through different inner calls, GetSelectedServiceId and
      // SelectService, so the value read back is whatever the inner client reports as selected.
      get {
        try {
          return obj.GetSelectedServiceId();
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
      set {
        try {
          obj.SelectService(value);
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   The services which have been discovered on the currently connected server.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(false)]
    [Category("BLEClient")]
    [Description("The services which have been discovered on the currently connected server.")]
    public ServiceList Services {
      // Each read wraps obj.GetServices() in a new ServiceList.
      get {
        try {
          return new ServiceList(obj.GetServices(), true);
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }
    
    /// <summary>
    ///   A timeout for the component.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [Category("BLEClient")]
    [DefaultValue(60)]
    [Description("A timeout for the component.")]
    public int Timeout {
      // Maps to the inner client's connect timeout, which the constructor sets to 60.
      get {
        try {
          return obj.GetConnectTimeout();
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
      set {
        try {
          obj.SetConnectTimeout(value);
        }
        catch (BleException e) { 
          throw new IPWorksBLEBleclientException(e); 
        }
      }
    }

    // Methods
    /// <summary>
    ///   Checks whether a BLE device is subscribed to a specific characteristic.
    /// </summary>
    public bool CheckCharacteristicSubscribed(int index) {
      // The runtime key check runs before the call, and then the result of obj.RefreshTimeout for
      // the given index is returned.
      RTKCheck();
      try {
        return obj.RefreshTimeout(index);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }

    /// %Config is a generic method available in every IPWorks BLE component.
    /// Some components might have additional configuration to take care of special features,
    /// so see the Config section for more information.
    public string Config(string configurationString) {
			// These four exact, case-sensitive keys are answered locally and return before
			// RTKCheck, so they work even when no valid runtime key is held.
			if (configurationString == "NodeID")
				return NodeIdProvider.GetNodeId();
			else if (configurationString == "BuildInfo")
				return "22.0.9046";
			else if (configurationString == "MajorVersion")
				return "22";
			else if (configurationString == "LicenseInfo")
				return LicenseHelper.GetLicenseInfo(40, typeof(Bleclient), rtk, "");
      // Matches after trimming and ignoring case, and needs an '=' somewhere after the start. For
      // example, " usefipscompliantapi=true" enables the FIPS mode through LicenseHelper and then
      // still falls through to obj.XD below. A null string skips this test through the null guard.
      if (configurationString != null && configurationString.Trim().StartsWith("UseFIPSCompliantAPI", StringComparison.CurrentCultureIgnoreCase) && configurationString.IndexOf('=') > 0) {
				LicenseHelper.UseFipsCompliantApi(rtk);
			}
      // Every other setting, null included, passes the key check and is then forwarded unchanged
      // to obj.XD, whose return value is the result.
      RTKCheck();
      try {
        return obj.XD(configurationString);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }

    /// <summary>
    ///   Connects to a remote server.
    /// </summary>
    public void Connect(string serverId) {
      // Like every method below, this checks the runtime key first, so a missing or bad key fails
      // before any BLE work starts. BleException is rethrown wrapped in
      // IPWorksBLEBleclientException.
      RTKCheck();
      try {
        obj.Connect(serverId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Closes the connection with the server.
    /// </summary>
    public void Disconnect() {
      // Forwards to obj.Disconnect after the key check.
      RTKCheck();
      try {
        obj.Disconnect();
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Discovers services, included services, characteristics, and descriptors on the connected server.
    /// </summary>
    public void Discover(string serviceUuids, string characteristicUuids, bool discoverDescriptors, string includedByServiceId) {
      // Forwards all four filters unchanged to obj.DiscoverServiceTree.
      RTKCheck();
      try {
        obj.DiscoverServiceTree(serviceUuids, characteristicUuids, discoverDescriptors, includedByServiceId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Discovers the characteristics present in a service.
    /// </summary>
    public void DiscoverCharacteristics(string serviceId, string characteristicUuids) {
      // Forwards the service id and UUID filter to obj.DiscoverCharacteristics.
      RTKCheck();
      try {
        obj.DiscoverCharacteristics(serviceId, characteristicUuids);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Discovers the descriptors in a characteristic.
    /// </summary>
    public void DiscoverDescriptors(string serviceId, string characteristicId) {
      // Forwards the service and characteristic ids to obj.DiscoverDescriptors.
      RTKCheck();
      try {
        obj.DiscoverDescriptors(serviceId, characteristicId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Discovers the services offered by the server.
    /// </summary>
    public void DiscoverServices(string serviceUuids, string includedByServiceId) {
      // Forwards to obj.DiscoverIncludedServices with the UUID filter and the including service
      // id.
      RTKCheck();
      try {
        obj.DiscoverIncludedServices(serviceUuids, includedByServiceId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Processes events from the internal message queue.
    /// </summary>
    public void DoEvents() {
      // Forwards to obj.WaitShort.
      RTKCheck();
      try {
        obj.WaitShort();
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Writes the value of the characteristic indicated by ServiceId and CharacteristicId.
    /// </summary>
    public void PostValue(string serviceId, string characteristicId, byte[] value) {
      // Unlike WriteValue, it takes no descriptor id, and it forwards to obj.PostValue.
      RTKCheck();
      try {
        obj.PostValue(serviceId, characteristicId, value);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   The cached value of the characteristic specified by the Index parameter.
    /// </summary>
    public byte[] QueryCharacteristicCachedVal(int index) {
      // Returns the byte array from obj.ReadCachedCharacteristicAt for the given index.
      RTKCheck();
      try {
        return obj.ReadCachedCharacteristicAt(index);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   The cached value of the descriptor specified by the Index parameter.
    /// </summary>
    public byte[] QueryDescriptorCachedVal(int index) {
      // Returns the byte array from obj.ReadCachedDescriptorAt for the given index.
      RTKCheck();
      try {
        return obj.ReadCachedDescriptorAt(index);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Reads the value from the characteristic or descriptor indicated by ServiceId, CharacteristicId, and DescriptorId.
    /// </summary>
    public byte[] ReadValue(string serviceId, string characteristicId, string descriptorId) {
      // Returns the bytes from obj.ReadValue. The descriptor id is passed along with the service
      // and characteristic ids, unchanged.
      RTKCheck();
      try {
        return obj.ReadValue(serviceId, characteristicId, descriptorId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Selects the service and characteristic specified by the parameters which are passed in.
    /// </summary>
    public void Select(string serviceId, string characteristicId) {
      // Selects both ids in one call to obj.SelectServiceCharacteristic, instead of setting the
      // Service and Characteristic properties one after the other.
      RTKCheck();
      try {
        obj.SelectServiceCharacteristic(serviceId, characteristicId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Starts scanning for advertising BLE servers.
    /// </summary>
    public void StartScanning(string serviceUuids) {
      // Forwards the service UUID filter to obj.StartScanning.
      RTKCheck();
      try {
        obj.StartScanning(serviceUuids);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Stops any previous scan for this client.
    /// </summary>
    public void StopScanning() {
      // Forwards to obj.StopScanning after the key check.
      RTKCheck();
      try {
        obj.StopScanning();
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Subscribes to change notifications of a characteristic.
    /// </summary>
    public void Subscribe(string serviceId, string characteristicId) {
      // Forwards the service and characteristic ids to obj.Subscribe.
      RTKCheck();
      try {
        obj.Subscribe(serviceId, characteristicId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
    
    /// <summary>
    ///   Unsubscribes from change notifications of a characteristic.
    /// </summary>
    public void Unsubscribe(string serviceId, string characteristicId) {
      // Forwards the service and characteristic ids to obj.Unsubscribe.
      RTKCheck();
      try {
        obj.Unsubscribe(serviceId, characteristicId);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    }
  
    /// <summary>
    ///   Writes the value of the characteristic or descriptor indicated by ServiceId, CharacteristicId, and DescriptorId.
    /// </summary>
    public void WriteValue(string serviceId, string characteristicId, string descriptorId, byte[] value) {
      // Forwards all three ids and the value to obj.WriteValue. The byte array is passed as given.
      RTKCheck();
      try {
        obj.WriteValue(serviceId, characteristicId, descriptorId, value);
      }
      catch (BleException e) {
        throw new IPWorksBLEBleclientException(e);
      }
    } 

    /// <summary>
    /// Handler signatures for the events above. The Fire methods and ReportEventError always pass
    /// this component as the sender.
    /// </summary>
    public delegate void OnAdvertisementHandler(object sender, BleclientAdvertisementEventArgs e);
    public delegate void OnConnectedHandler(object sender, BleclientConnectedEventArgs e);
    public delegate void OnDisconnectedHandler(object sender, BleclientDisconnectedEventArgs e);
    public delegate void OnDiscoveredHandler(object sender, BleclientDiscoveredEventArgs e);
    public delegate void OnErrorHandler(object sender, BleclientErrorEventArgs e);
    public delegate void OnLogHandler(object sender, BleclientLogEventArgs e);
    public delegate void OnServerUpdateHandler(object sender, BleclientServerUpdateEventArgs e);
    public delegate void OnStartScanHandler(object sender, BleclientStartScanEventArgs e);
    public delegate void OnStopScanHandler(object sender, BleclientStopScanEventArgs e);
    public delegate void OnSubscribedHandler(object sender, BleclientSubscribedEventArgs e);
    public delegate void OnUnsubscribedHandler(object sender, BleclientUnsubscribedEventArgs e);
    public delegate void OnValueHandler(object sender, BleclientValueEventArgs e);
    public delegate void OnWriteResponseHandler(object sender, BleclientWriteResponseEventArgs e);
  }
}
