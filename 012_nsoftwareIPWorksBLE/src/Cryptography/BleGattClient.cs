/*
 * Acts as a Bluetooth LE GATT client on the Windows Runtime Bluetooth APIs: it scans for
 * advertisements, connects to one device by address, discovers services, characteristics and
 * descriptors into in-memory lists, and reads, writes and subscribes to them. Discovery fills
 * services, charsByService and descriptorsByChar, and the public read, write and subscribe calls
 * look attributes up in those maps by hex handle IDs, so discovery must come before they are used.
 * Each asynchronous platform call is waited on through AsyncHelper.w with the connect timeout.
 * Results reach the owner only through the Raise* methods, which do nothing once component is
 * null. Per-characteristic subscription state is cached in subscribed and refreshed from reads and
 * writes of CCCD descriptors.
 */
#pragma warning disable 1591

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime;
using System.Text;
using System.Threading;

using Windows.Devices.Bluetooth;
using Windows.Devices.Bluetooth.Advertisement;
using Windows.Devices.Bluetooth.GenericAttributeProfile;
using Windows.Foundation;
using Windows.Storage.Streams;

namespace nsoftware.IPWorksBLE.Cryptography {
internal sealed partial class BleGattClient : ComponentBase, IGattOperations, IDescriptorHost {

  /// <summary>
  /// Service ID to its discovered characteristics. AddService creates the entry together with the
  /// service, so indexing by any ID taken from services cannot miss.
  /// </summary>
  private Dictionary<string, List<CharacteristicInfo>> charsByService;
  /// <summary>
  /// Characteristic ID to its discovered descriptors. AddCharacteristic creates the entry, so
  /// ContainsKey on this map also serves as the "characteristic has been discovered" check in
  /// ReadValue and WriteValue.
  /// </summary>
  private Dictionary<string, List<DescriptorInfo>> descriptorsByChar;
  /// <summary>
  /// Discovered services in discovery order; TryFindService scans it linearly and rediscovered
  /// services are not added again.
  /// </summary>
  private List<ServiceInfo> services;
  /// <summary>
  /// Holds the same list object as charsByService for the selected service, so characteristics
  /// discovered later also show up here without reselecting.
  /// </summary>
  private List<CharacteristicInfo> selectedChars;
  /// <summary>
  /// Holds the same list object as descriptorsByChar for the selected characteristic, or a fresh
  /// empty list when nothing is selected.
  /// </summary>
  private List<DescriptorInfo> selectedDescriptors;
  /// <summary>
  /// Characteristic ID to last known subscription state. A missing key means the state is unknown,
  /// which makes IsNotifying ask the device. Once a key exists its value is returned without a
  /// device read.
  /// </summary>
  private Dictionary<string, bool> subscribed;
  
  /// <summary>
  /// Created on the first StartScanning and reused afterwards, so its Stopped and Received handlers
  /// are attached only once.
  /// </summary>
  private BluetoothLEAdvertisementWatcher watcher = null;
  private BluetoothLEDevice device = null;
  private string selectedServiceId = "";
  private string selectedCharId = "";
  /// <summary>
  /// Passed as the timeout to every AsyncHelper.w wait; SetConnectTimeout clamps negative values to
  /// 0.
  /// </summary>
  private int connectTimeout = 60;
  
  private bool autoDiscoverChars = false;
  private bool autoDiscoverDescriptors = false;
  private bool autoDiscoverIncluded = false;
  /// <summary>
  /// When false, Discovered events are raised only for attributes seen for the first time.
  /// </summary>
  private bool includeRediscovered = true;
  /// <summary>
  /// Log messages whose level (1 info, 2 verbose, 3 debug) is greater than this are dropped by
  /// WriteLog.
  /// </summary>
  private int logLevel = 1;
  private bool preferIndications = false;
  private bool activeScanning = false;
  /// <summary>
  /// Starts true; set false by a successful Connect and toggled by OnConnectionStatusChanged as the
  /// system reports the link going up or down.
  /// </summary>
  private bool offline = true;
  /// <summary>
  /// Seconds StartScanning waits for the watcher to reach Started.
  /// </summary>
  private int scanStartedTimeout = 2;
  private bool queryDeviceInfo = false;
  private IBleComponent component = null;
  /// <summary>
  /// Set during teardown in XU so finally blocks skip their FN call.
  /// </summary>
  private bool disposing = false;
  /// <summary>
  /// advertisement, advertisementArgs and serviceData are set only while OnAdvertisementReceived
  /// runs and cleared in its finally block, which is why the advertisement settings in XD work only
  /// inside the Advertisement event.
  /// </summary>
  private BluetoothLEAdvertisement advertisement = null;
  private BluetoothLEAdvertisementReceivedEventArgs advertisementArgs = null;
  private Dictionary<Guid, Byte[]> serviceData = null;
  /// <summary>
  /// Service IDs on the current recursive included-service walk, used to detect cycles when
  /// autoDiscoverIncluded is on.
  /// </summary>
  private Stack<String> includeChain = null;

  /// <summary>
  /// The owner is kept only when a implements IBleComponent; otherwise component stays null and
  /// every Raise* call is a no-op. m goes to the base class.
  /// </summary>
  public BleGattClient(object a, object m) : base(m) {
    if (a is IBleComponent) {
      component = (IBleComponent) a;
    }
    InitializeState();
  }

  /// <summary>
  /// Resets discovery results, selection and most settings to their defaults; offline,
  /// scanStartedTimeout and queryDeviceInfo are not touched here.
  /// </summary>
  private void InitializeState() {
    charsByService = new Dictionary<String, List<CharacteristicInfo>>();
    descriptorsByChar = new Dictionary<String, List<DescriptorInfo>>();
    services = new List<ServiceInfo>();
    this.selectedChars = new List<CharacteristicInfo>();
    selectedDescriptors = new List<DescriptorInfo>();
    selectedServiceId = "";
    this.selectedCharId = "";
    connectTimeout = 60;
    
    autoDiscoverChars = false;
    autoDiscoverDescriptors = false;
    autoDiscoverIncluded = false;
    includeRediscovered = true;
    logLevel = 1;
    preferIndications = false;
    activeScanning = false;
    
    ClearAdvertisement();
    includeChain = new Stack<String>();
    subscribed = new Dictionary<String, bool>();
  }
  
  private void ClearAdvertisement() {
    advertisementArgs = null;
    advertisement = null;
    serviceData = null;
  }

  /// <summary>
  /// With a true and crq false, component is cleared first so nothing more reaches the owner,
  /// disposing is set, and scanning and Ol are attempted with every exception swallowed so teardown
  /// always reaches base.XU.
  /// </summary>
  public override void XU(bool a) {
    if(a && !crq) {
     component = null;
     disposing = true;
     try{
      StopScanning();
     }catch{}
     try{
      Ol();
     }catch{}      
    }
    base.XU(a);
  }

  public bool GetActiveScanning() {return activeScanning;}

  public void SetActiveScanning(bool a) {

    // IsScanning also counts the Stopping state, so the value is locked until the watcher has
    // fully stopped; setting the same value is always allowed.
    if (IsScanning() && !(a == activeScanning)) throw new BleException(602, @"You cannot change the ActiveScanning property while scanning.");

    activeScanning = a;
  }

  public string GetPendingBytes() {return selectedCharId;}

  /// <summary>
  /// A blank ID clears the characteristic selection. Otherwise a service must be selected, and
  /// GetCharacteristic throws 601 before any field changes if the ID is not found under that
  /// service, so a failed call leaves the previous selection intact.
  /// </summary>
  public void SelectCharacteristic(String a) {

    if (string.IsNullOrWhiteSpace(a)) {
      selectedCharId = "";
      selectedDescriptors = new List<DescriptorInfo>();

    } else {

      if (selectedServiceId.Equals("")) {
        throw new BleException(602, @"You must select a service before selecting a characteristic.");
      }

      GetCharacteristic(selectedServiceId, a);
      selectedCharId = a;
      selectedDescriptors = descriptorsByChar[a];
    }
  }

  public bool IsOffline() {return offline;}
  
    public void SetOffline(bool a) {
    offline = a;
  }
  
    public List<CharacteristicInfo> CaptureMasterThread() {return selectedChars;}

  public List<DescriptorInfo> GetDescriptors() {return selectedDescriptors;}
  
  /// <summary>
  /// Only Started and Stopping count as scanning; Created, Stopped and Aborted do not.
  /// </summary>
  public bool IsScanning() {return watcher != null && (watcher.Status == BluetoothLEAdvertisementWatcherStatus.Started || watcher.Status == BluetoothLEAdvertisementWatcherStatus.Stopping);}
  
  public string GetUseMasterThread() {return device == null ? "" : BleConvert.b(device.BluetoothAddress);}
  
    public string CloseRecordFile() {return device == null ? "" : device.Name;}
  
  public string GetSelectedServiceId() {return selectedServiceId;}

  /// <summary>
  /// A blank ID clears the service, characteristic and descriptor selection. Otherwise GetService
  /// throws 601 for an undiscovered ID before anything changes; on success the characteristic
  /// selection is reset and selectedChars takes the service's live list.
  /// </summary>
  public void SelectService(String a) {

    if (string.IsNullOrWhiteSpace(a)) {
      selectedCharId = "";
      selectedDescriptors = new List<DescriptorInfo>();
      selectedServiceId = "";
      this.selectedChars = new List<CharacteristicInfo>();

    } else {
      GetService(a);
      selectedCharId = "";
      selectedDescriptors = new List<DescriptorInfo>();
      selectedServiceId = a;
      selectedChars = charsByService[a];
    }
  }

  public List<ServiceInfo> GetServices() {return services;}
  
  public int GetConnectTimeout() {return connectTimeout;}
  
  /// <summary>
  /// Negative input becomes 0; for example -5 is stored as 0.
  /// </summary>
  public void SetConnectTimeout(int a) {connectTimeout = (a < 0 ? 0 : a);}
  
  /// <summary>
  /// Each branch returns the current value as a string when a.Y() is true and otherwise stores the
  /// parsed value from a.d() or a.x(). Branches that only have a read path, such as
  /// GattObjTreeInfo, do nothing on the other path and fall through to return "". Names not matched
  /// here go to base.XD.
  /// </summary>
  protected internal override string XD(ConfigLine a) {

    if (a.u("AutoDiscoverCharacteristics")) {
      if (a.Y()) return autoDiscoverChars + "";
      autoDiscoverChars = a.d();
    } else if (a.u("AutoDiscoverDescriptors")) {
      if (a.Y()) return autoDiscoverDescriptors + "";
      autoDiscoverDescriptors = a.d();
    } else if (a.u("AutoDiscoverIncludedServices")) {
      if (a.Y()) return autoDiscoverIncluded + "";
      autoDiscoverIncluded = a.d();
    } else if (a.u("GattObjTreeInfo")) {
      if (a.Y()) return GetGattTreeInfo();
    } else if (a.u("IncludeRediscovered")) {
      if (a.Y()) return includeRediscovered + "";
      includeRediscovered = a.d();
    } else if (a.u("LogLevel")) {
      if (a.Y()) return logLevel + "";
      logLevel = a.x();
    } else if (a.u("ManufacturerCompanyId")) {
      // Index range is 0 to ManufacturerData.Count - 1; for example with two entries, index 2
      // throws 202.
      if (a.Y()) {
        EnsureInAdvertisement(a.l());
        int pIndex = a.S();
        if (pIndex < 0 || !(pIndex < advertisement.ManufacturerData.Count)) throw new BleException(202, string.Format("Index '{0}' is invalid for {1}.", pIndex, a.l()));
        return advertisement.ManufacturerData[pIndex].CompanyId + "";
      }
    } else if (a.u("ManufacturerData")) {
      if (a.Y()) {
        EnsureInAdvertisement(a.l());
        int pIndex = a.S();
        if (pIndex < 0 || !(pIndex < advertisement.ManufacturerData.Count)) throw new BleException(202, string.Format("Index '{0}' is invalid for {1}.", pIndex, a.l()));
        return DataUtil.JN(BleConvert.j(advertisement.ManufacturerData[pIndex].Data), FF());
      }
    } else if (a.u("ManufacturerDataCount")) {
      if (a.Y()) {
        EnsureInAdvertisement(a.l());
        return advertisement.ManufacturerData.Count + "";
      }
    } else if (a.u("PreferIndications")) {
      if (a.Y()) return preferIndications + "";
      preferIndications = a.d();
    } else if (a.u("ServiceData")) {
      // Looks up the payload stored by ParseServiceData for the UUID from BleConvert.H(a.V()) and
      // throws 202 when the current advertisement carried none for it.
      if (!a.Y()) {
        EnsureInAdvertisement(a.l());
        Guid pId = BleConvert.H(a.V());
        Byte[] pData;
        if (serviceData.TryGetValue(pId, out pData)) return DataUtil.JN(pData, FF());
        throw new BleException(202, string.Format("No service data in advertisement for UUID {0}.", pId.ToString()));
      }
    } else if (a.u("ScanStartedTimeout")) {
      if (a.Y()) return scanStartedTimeout + "";
      scanStartedTimeout = a.x();
    } else if (a.u("AdvertisementRawData") && a.Y()) {
       return BuildAdvertisementRawData();
    } else if (a.u("QueryAdditionalDeviceInfo") ) {
      if (a.Y()) return queryDeviceInfo + "";
      queryDeviceInfo = a.d();
    } else if (a.u("MaxPduSize") && a.Y()) {
        ServiceInfo oGatt;
        if (TryFindService(selectedServiceId, out oGatt)) {
          return oGatt.U.Session.MaxPduSize + "";
        }
        return "";
    } else return base.XD(a);

    return "";
  }

  /// <summary>
  /// Blank input, or the address of the device already connected while it is online, returns at
  /// once. Any running scan is stopped and an existing device goes through Ol before the new device
  /// is requested.
  /// </summary>
  public void Connect(String a) {

    a = a.Trim();
    // Trimming first means " AA:BB " and "aa:bb" style variants compare equal to the current
    // address, since the comparison ignores case.
    if (string.IsNullOrEmpty(a) || (a.Equals(GetUseMasterThread(), StringComparison.OrdinalIgnoreCase) && !IsOffline())) return;

    UInt64 pServerId = BleConvert.k(a);

    if (IsScanning()) {
      StopScanning();
    }

    if (device != null) {
      Ol();
    }

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      BluetoothLEDevice pDevice = null;

      try {

        LogInfo(string.Format(@"Attempting to connect to server ID {0}.", a), @"Connection");

        // The device object is only kept in device after the null check, so a failed lookup never
        // replaces the field.
        pDevice = AsyncHelper.w(BluetoothLEDevice.FromBluetoothAddressAsync(pServerId), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        if (pDevice == null) throw new BleException(604, string.Format(@"Connection to server ID {0} was unsuccessful.", a));

        // Name and service-change handlers are attached before device is set; their handlers
        // return early while device is null.
        pDevice.NameChanged += OnNameChanged;
        pDevice.GattServicesChanged += OnServicesChanged;
        device = pDevice;

        LogInfo(string.Format(@"Successfully connected to server ID {0}.", a), @"Connection");
        
        SetOffline(false);
        RaiseConnected(0, @"OK");

        // Attached after Connected is raised, so the status handler does not see the
        // offline-to-online step this method already reported.
        device.ConnectionStatusChanged += OnConnectionStatusChanged;

      } catch (System.Exception ex) {

        // The partly obtained device is disposed here so a failed attempt leaves device unchanged.
        // RethrowFatal lets a BleException with code 201 escape; any other failure is reported as
        // a Connected event with code 604 instead of an exception.
        if (pDevice != null) {
          pDevice.Dispose();
          pDevice = null;
        }
        LogInfo(string.Format(@"Failed to connect to server ID {0}.", a), @"Connection");
        LogDebug(ex.ToString(), @"Connection");

        RethrowFatal(ex);
        RaiseConnected(604, ex.Message);
      }
    }
  }

  /// <summary>
  /// a and m are UUID filters for services and characteristics, s forces descriptor discovery for
  /// this call only, and a non-blank y makes the walk start from that service's included services
  /// instead of the root.
  /// </summary>
  public void DiscoverServiceTree(String a, String m, bool s, String y) {

    EnsureConnected();
    ServiceInfo pService = !string.IsNullOrWhiteSpace(y) ? GetService(y) : null;
    ICollection<Guid> pSrvcIds = BleConvert.A(a);
    ICollection<Guid> pCharIds = BleConvert.A(m);
    // Saves the current autoDiscoverDescriptors value so the finally block can restore it after s
    // has been OR'ed in for this call.
    bool pOrigAutoDiscoverChars = autoDiscoverDescriptors;
    autoDiscoverDescriptors = autoDiscoverDescriptors || s;

    try {

      IEnumerable<ServiceInfo> pNewSrvcs = pService == null ? DiscoverRootServices(pSrvcIds) : DiscoverIncludedServicesOf(pSrvcIds, pService);

      // When autoDiscoverChars is on, AddService has already discovered each new service's
      // characteristics, so this loop runs only in the other case.
      if (!autoDiscoverChars) {
        foreach (ServiceInfo pNewService in pNewSrvcs) {
          DiscoverCharacteristicsOf(pNewService, pCharIds);
        }
      }

    } catch (System.Exception ex) {
      j(ex);
    } finally {
      autoDiscoverDescriptors = pOrigAutoDiscoverChars;
      if (!disposing) FN();
    }
  }

  /// <summary>
  /// Discovers characteristics of one already discovered service; an empty parsed UUID collection
  /// means all characteristics.
  /// </summary>
  public void DiscoverCharacteristics(String a, String m) {

    EnsureConnected();
    ICollection<Guid> pCharIds = BleConvert.A(m);
    ServiceInfo pService = GetService(a);
    DiscoverCharacteristicsOf(pService, pCharIds);
  }

  /// <summary>
  /// GetCharacteristic is called with the same service ID, so both the service and the
  /// characteristic must already be discovered; a null UUID asks for every descriptor.
  /// </summary>
  public void DiscoverDescriptors(String a, String m) {

    EnsureConnected();
    ServiceInfo pService = GetService(a);
    CharacteristicInfo pCharacteristic = GetCharacteristic(a, m);
    DiscoverDescriptorsOf(pService, pCharacteristic, null);
  }

  public void DiscoverIncludedServices(String a, String m) {

    EnsureConnected();
    ICollection<Guid> pSrvcIds = BleConvert.A(a);
    // Cleared here so a chain left by an earlier walk cannot cause a false cycle report.
    includeChain.Clear();

    if (string.IsNullOrWhiteSpace(m)) {
      DiscoverRootServices(pSrvcIds);
    } else {
      ServiceInfo pService = GetService(m);
      DiscoverIncludedServicesOf(pSrvcIds, pService);
    }
  }

  /// <summary>
  /// Writes without response and raises no WriteResponse event, unlike WriteValue. A service ID is
  /// required, and the ContainsKey check runs before GetCharacteristic, whose map indexer would
  /// otherwise throw a KeyNotFoundException for an unknown service.
  /// </summary>
  public void PostValue(String a, String m, Byte[] s) {

    EnsureConnected();
    if (string.IsNullOrEmpty(a) && !string.IsNullOrEmpty(m)) throw new BleException(202, @"Must supply a service ID.");
    if (string.IsNullOrEmpty(m)) throw new BleException(202, @"Must supply a characteristic ID.");
    if (!charsByService.ContainsKey(a)) throw new BleException(601, string.Format(@"No service with the ID ""{0}"" has been discovered.", a));

    CharacteristicInfo pCharacteristic = GetCharacteristic(a, m);
    WriteCharacteristic(pCharacteristic, s, false);
  }

  /// <summary>
  /// An empty descriptor ID s reads the characteristic itself; otherwise the descriptor s of
  /// characteristic m is read. Both reads bypass the cache and raise a Value event before returning
  /// the bytes.
  /// </summary>
  public Byte[] ReadValue(String a, String m, String s) {

    EnsureConnected();
    if (string.IsNullOrEmpty(a)) throw new BleException(202, @"Must supply a service ID.");
    if (string.IsNullOrEmpty(m)) throw new BleException(202, @"Must supply a characteristic ID.");
    if (!charsByService.ContainsKey(a)) throw new BleException(601, string.Format(@"No service with the ID ""{0}"" has been discovered.", a));
    if (!descriptorsByChar.ContainsKey(m)) throw new BleException(601, string.Format(@"No characteristic with the ID ""{0}"" has been discovered for the service with ID ""{1}"".", m, a));

    Byte[] pData = new Byte[] {};

    if (string.IsNullOrEmpty(s)) {

      CharacteristicInfo pCharacteristic = GetCharacteristic(a, m);
      pData = ReadCharacteristic(pCharacteristic, true);
      RaiseValue(a, m, s, pCharacteristic.x(), pCharacteristic.Y(), pData);

    } else {

      // GetDescriptor looks only under characteristic m; the service ID a is checked above but not
      // used in this lookup.
      DescriptorInfo pDescriptor = GetDescriptor(m, s);
      pData = ReadDescriptor(pDescriptor, true);
      RaiseValue(a, m, s, pDescriptor.b(), pDescriptor.r(), pData);
    }

    return pData;
  }

  /// <summary>
  /// A blank characteristic ID selects only the service. With the same service already selected,
  /// only the characteristic changes, and only if it differs.
  /// </summary>
  public void SelectServiceCharacteristic(String a, String m) {

    EnsureConnected();
    if (string.IsNullOrWhiteSpace(a) && !string.IsNullOrWhiteSpace(m)) {
      throw new BleException(202, @"Must supply a service ID.");
    }
    if (string.IsNullOrWhiteSpace(m)) {
      SelectService(a);
    } else if (selectedServiceId == a) {
      if (selectedCharId != m) SelectCharacteristic(m);
    } else {
      // Switching service and characteristic together: if the characteristic is not found, the
      // previous service and its characteristic list are put back, while the characteristic and
      // descriptor selections stay cleared by SelectService. The error goes to j rather than being
      // thrown.
      string pOrigService = selectedServiceId;
      List<CharacteristicInfo> pOrigChars = selectedChars;
      SelectService(a);
      try {
        SelectCharacteristic(m);
      } catch (System.Exception ex) {
        j(ex);
        selectedServiceId = pOrigService;
        selectedChars = pOrigChars;
      } finally {
        FN();
      }
    }
  }

  /// <summary>
  /// Returns at once if a scan is already running. The adapter checks throw 613 when no default
  /// adapter exists or it lacks Low Energy support.
  /// </summary>
  public void StartScanning(String a) {

    if(IsScanning())return;

    IList<Guid> pFilterIds;
    BluetoothLEAdvertisementFilter pFilter;
    DateTime pTimeoutAt;

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      BluetoothAdapter pAdapter = AsyncHelper.w(BluetoothAdapter.GetDefaultAsync(), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
      if (pAdapter == null) throw new BleException(613, @"No Bluetooth adapter found.");
      if (!pAdapter.IsLowEnergySupported) throw new BleException(613, @"Bluetooth adapter does not support Low Energy.");
    }

    if (watcher == null) {
      watcher = new BluetoothLEAdvertisementWatcher();
      watcher.Stopped += OnWatcherStopped;
      watcher.Received += OnAdvertisementReceived;
    }

    pFilterIds = BleConvert.A(a);
    pFilter = new BluetoothLEAdvertisementFilter();
    // An empty UUID list leaves the filter empty, so every advertisement is delivered; otherwise
    // only advertisements listing one of the given service UUIDs pass.
    if (pFilterIds.Count > 0) {
      pFilter.Advertisement = new BluetoothLEAdvertisement();
      foreach (Guid pFilterId in pFilterIds) pFilter.Advertisement.ServiceUuids.Add(pFilterId);
    }

    watcher.AdvertisementFilter = pFilter;
    watcher.ScanningMode = activeScanning ? BluetoothLEScanningMode.Active : BluetoothLEScanningMode.Passive;

    LogVerbose(@"Scanning is starting.", @"Scanning");
    LogDebug(string.Format("Scanning parameters:\r\n\tActive scanning: {0}\r\n\tService UUIDs: {1}.", activeScanning, string.Join(", ", pFilterIds)), @"Scanning");

    watcher.Start();

    // Polls until the watcher reports Started or scanStartedTimeout seconds pass; with the default
    // of 2 the loop gives up after about two seconds.
    pTimeoutAt = DateTime.Now.AddSeconds(scanStartedTimeout);
    while (watcher.Status != BluetoothLEAdvertisementWatcherStatus.Started && DateTime.Now < pTimeoutAt) {
      WaitRemaining();
    }

    // A watcher that does not start in time is only logged: no exception is thrown and no
    // StartScan event is raised.
    if (watcher.Status == BluetoothLEAdvertisementWatcherStatus.Started) {
      LogInfo(@"Scanning started.", @"Scanning");
      RaiseStartScan(BleConvert.l(pFilterIds));
    } else {
      LogInfo(@"Scanning failed to start.", @"Scanning");
    }
  }

  /// <summary>
  /// Blocks, calling WaitRemaining, until the watcher leaves both the Started and Stopping states.
  /// </summary>
  public void StopScanning() {if(!IsScanning())return;
    LogVerbose(@"Scanning is stopping.", @"Scanning");
    watcher.Stop();
    while (IsScanning()) {
      WaitRemaining();
    }
  }

  /// <summary>
  /// Subscribes to one characteristic; SetNotify throws 602 when H() is false and returns early if
  /// the cached state already shows a subscription.
  /// </summary>
  public void Subscribe(String a, String m) {

    EnsureConnected();
    if (!charsByService.ContainsKey(a)) throw new BleException(601, string.Format(@"No service with the ID ""{0}"" has been discovered.", a));

    CharacteristicInfo pCharacteristic = GetCharacteristic(a, m);
    SetNotify(pCharacteristic, true);
  }

  /// <summary>
  /// Three modes: service and characteristic unsubscribes one; service alone unsubscribes every
  /// characteristic of that service whose H() is true; neither unsubscribes all such
  /// characteristics across all discovered services.
  /// </summary>
  public void Unsubscribe(String a, String m) {

    EnsureConnected();

    if (string.IsNullOrEmpty(a) && !string.IsNullOrEmpty(m)) throw new BleException(202, @"Must supply a service ID.");

    if (!string.IsNullOrEmpty(a) && !string.IsNullOrEmpty(m)) {

      if (!charsByService.ContainsKey(a)) throw new BleException(601, string.Format(@"No service with the ID ""{0}"" has been discovered.", a));

      CharacteristicInfo pCharacteristic = GetCharacteristic(a, m);
      SetNotify(pCharacteristic, false);

    } else if (!string.IsNullOrEmpty(a)) {

      List<CharacteristicInfo> pCharacteristics;
      if (!charsByService.TryGetValue(a, out pCharacteristics)) throw new BleException(601, string.Format(@"No service with the ID ""{0}"" has been discovered.", a));
      foreach (CharacteristicInfo pCharacteristic in pCharacteristics) if (pCharacteristic.H()) {
        SetNotify(pCharacteristic, false);
      }

    } else {

      foreach (ServiceInfo pService in services) {
        // Safe to index because every entry in services got a charsByService entry in AddService.
        foreach (CharacteristicInfo pCharacteristic in charsByService[pService.G]) if (pCharacteristic.H()) {
          SetNotify(pCharacteristic, false);
        }
      }
    }
  }

  /// <summary>
  /// Writes with response and raises WriteResponse only after the write succeeds; a failure
  /// propagates and no event is raised. An empty descriptor ID writes the characteristic, otherwise
  /// the descriptor.
  /// </summary>
  public void WriteValue(String a, String m, String s, Byte[] y) {

    EnsureConnected();
    if (string.IsNullOrEmpty(a)) throw new BleException(202, @"Must supply a service ID.");
    if (string.IsNullOrEmpty(m)) throw new BleException(202, @"Must supply a characteristic ID.");
    if (!charsByService.ContainsKey(a)) throw new BleException(601, string.Format(@"No service with the ID ""{0}"" has been discovered.", a));
    if (!descriptorsByChar.ContainsKey(m)) throw new BleException(601, string.Format(@"No characteristic with the ID ""{0}"" has been discovered for the service with ID ""{1}"".", m, a));
    
    if (string.IsNullOrEmpty(s)) {

      CharacteristicInfo pCharacteristic = GetCharacteristic(a, m);
      WriteCharacteristic(pCharacteristic, y, true);
      this.RaiseWriteResponse(a, m, s, pCharacteristic.x(), pCharacteristic.Y());

    } else {

      DescriptorInfo pDescriptor = GetDescriptor(m, s);
      WriteDescriptor(pDescriptor, y);
      this.RaiseWriteResponse(a, m, s, pDescriptor.b(), pDescriptor.r());

    }
  }
  
  /// <summary>
  /// If the characteristic already has an entry in subscribed it is marked true; no entry is
  /// created otherwise. The bytes are then raised as a Value event with an empty descriptor ID and
  /// the service ID taken from the characteristic ID.
  /// </summary>
  public void WriteBuffer(CharacteristicInfo a, IBuffer m) {

   if(subscribed.ContainsKey(a.F))subscribed[a.F]=true;

   RaiseValue(ServiceIdOf(a.F), a.F, "", a.x(), a.Y(), BleConvert.j(m));
  }
  
  /// <summary>
  /// Cached read; on failure an empty array is returned rather than an exception.
  /// </summary>
  public Byte[] ReadValue(CharacteristicInfo a) {return ReadCharacteristic(a, false);}


  /// <summary>
  /// Returns false when H() is false and the cached state when one exists. Otherwise it makes sure
  /// the CCCD is discovered (once per characteristic, tracked by u), reads it from the device, and
  /// treats any value other than None as subscribed.
  /// </summary>
  public bool IsNotifying(CharacteristicInfo a) {
    
    if (!a.H()) return false;
    
    bool pIsSubscribed;
    if (subscribed.TryGetValue(a.F, out pIsSubscribed)) return pIsSubscribed;

    if (a.h != null && !a.u) {
      WriteString(a, @"00002902-0000-1000-8000-00805F9B34FB");
      a.u = true;
    }

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      try {

        LogDebug(string.Format(@"Getting CCCD state for characteristic ID ""{0}"" from device.", a.F), @"Subscriptions");

        GattReadClientCharacteristicConfigurationDescriptorResult pRes = AsyncHelper.w(a.h.ReadClientCharacteristicConfigurationDescriptorAsync(), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pRes.Status, pRes.ProtocolError, @"Subscriptions");

        pIsSubscribed = pRes.ClientCharacteristicConfigurationDescriptor != GattClientCharacteristicConfigurationDescriptorValue.None;
        // Caching the answer means later calls for this characteristic skip the device read.
        subscribed.Add(a.F, pIsSubscribed);

        LogDebug(string.Format(@"Got CCCD state for characteristic ID ""{0}"" from device.", a.F), @"Subscriptions");
        return pIsSubscribed;

      } catch (System.Exception ex) {
        // A missing or unreadable CCCD is logged at debug level and raised as error 610 unless
        // fatal, then cached as false so the device is not asked again.
        ReportError(ex, 3, string.Format(@"Characteristic ID ""{0}"" doesn't have a CCCD.", a.F), @"Subscriptions", 610);
        subscribed.Add(a.F, false);
        return false;
      }
    }
  }

  public void SetNotify(CharacteristicInfo a, bool m) {
    
    // Precondition: H() must be true, otherwise 602 is thrown before any device traffic.
    if (!a.H()) throw new BleException(602, @"A characteristic cannot be subscribed to unless it has the 'Notify' and/or 'Indicate' flag set.");

    bool pIsAlreadySubscribed;
    if (subscribed.TryGetValue(a.F, out pIsAlreadySubscribed) && pIsAlreadySubscribed == m) return;

    GattClientCharacteristicConfigurationDescriptorValue pConfig = GattClientCharacteristicConfigurationDescriptorValue.None;
    if (m) {
      pConfig = GattClientCharacteristicConfigurationDescriptorValue.Notify;
      // Notify is the default; Indicate is used when f(16) is false, or when preferIndications is
      // set and f(32) is true. For example with f(16) and f(32) both true and preferIndications
      // off, Notify is written.
      if (!a.f(16) || (preferIndications && a.f(32))) pConfig = GattClientCharacteristicConfigurationDescriptorValue.Indicate;
    }

    // The CCCD lookup runs before the write so descriptorsByChar holds it; u keeps this to once
    // per characteristic.
    if (a.h != null && !a.u) {
      WriteString(a, @"00002902-0000-1000-8000-00805F9B34FB");
      a.u = true;
    }

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      try {

        LogInfo((m ? "Subscribing to" : "Unsubscribing from") + string.Format(@" characteristic ID ""{0}"".", a.F), @"Subscriptions");

        GattWriteResult pRes = AsyncHelper.w(a.h.WriteClientCharacteristicConfigurationDescriptorWithResultAsync(pConfig), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pRes.Status, pRes.ProtocolError, @"Subscriptions");

        // The cache is updated only after the write result is checked, so a failed write leaves
        // the previous state in place.
        subscribed[a.F] = m;

        LogInfo(@"Successfully " + (m ? "subscribed to" : "unsubscribed from") + string.Format(@" characteristic ID ""{0}"".", a.F), @"Subscriptions");
        if (m) this.RaiseSubscribed(ServiceIdOf(a.F), a.F, a.x(), a.Y());
        else this.RaiseUnsubscribed(ServiceIdOf(a.F), a.F, a.x(), a.Y());

      } catch (System.Exception ex) {
        LogInfo(@"Failed to " + (m ? "subscribe to" : "unsubscribe from") + string.Format(@" characteristic ID ""{0}"".", a.F), @"Subscriptions");
        throw ex;
      }
    }
  }

  /// <summary>
  /// Despite its name this writes nothing: it makes sure a descriptor with UUID m is present for
  /// the characteristic, discovering only that UUID when none is already known.
  /// </summary>
  public void WriteString(CharacteristicInfo a, String m) {

    Guid pDescrUuid = new Guid(m);
    String pDescrIdStr = BleConvert.i(pDescrUuid);
    List<DescriptorInfo> pDescriptors;
    LogDebug(string.Format(@"Ensuring that any ""{0}"" descriptors has been discovered for characteristic ID ""{1}"".", pDescrIdStr, a.F), @"Debug");
    pDescriptors = descriptorsByChar[a.F];
    foreach (DescriptorInfo pDescriptor in pDescriptors) {
      // Guid.ToString gives lowercase hyphenated form, so the comparison ignores case to match b()
      // regardless of its casing.
      if (pDescriptor.b().Equals(pDescrUuid.ToString(), StringComparison.OrdinalIgnoreCase)) return;
    }
    DiscoverDescriptorsOf(GetService(ServiceIdOf(a.F)), a, new Guid(m));
  }

  /// <summary>
  /// Writes m, converted through DataUtil and BleConvert.p, to the first descriptor of the
  /// characteristic whose UUID is the Characteristic User Description UUID. Throws 611 when none
  /// has been discovered; write failures are logged at debug level and rethrown.
  /// </summary>
  public void SetDescriptor(CharacteristicInfo a, String m) {

    IBuffer pNewDescrValue = BleConvert.p(DataUtil.hU(DataUtil.JC(m, FF())));

    GattDescriptor pDescr = null;
    foreach (DescriptorInfo pDescrWrapper in descriptorsByChar[a.F]) {
      if (pDescrWrapper.b().Equals("00002901-0000-1000-8000-00805F9B34FB", StringComparison.OrdinalIgnoreCase)) {
        pDescr = pDescrWrapper.P;
        break;
      }
    }
    if (pDescr == null) {
      throw new BleException(611, string.Format(@"Characteristic with ID ""{0}"" does not have a Characteristic User Description descriptor despite having the 'Writable Auxiliaries' flag set.", a.F));
    }

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      try {

        LogDebug(@"Writing new value to User Description descriptor.", @"Debug");

        GattWriteResult pWriteRes = AsyncHelper.w(pDescr.WriteValueWithResultAsync(pNewDescrValue), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pWriteRes.Status, pWriteRes.ProtocolError, @"Debug");

        LogDebug(string.Format(@"Successfully wrote new value to Characteristic User Description descriptor for characteristic ID ""{0}"".", a.F), @"Debug");

      } catch (System.Exception ex) {
        LogDebug(string.Format(@"Failed to write new value to Characteristic User Description descriptor for characteristic ID ""{0}"".", a.F), @"Debug");
        throw ex;
      }
    }
  }
  
  /// <summary>
  /// Cached descriptor read; failures yield an empty array.
  /// </summary>
  public Byte[] ReadCachedDescriptor(DescriptorInfo a) {return ReadDescriptor(a, false);}

  /// <summary>
  /// Runs for each received advertisement. The args are stored first so XD's advertisement settings
  /// work while the owner handles the event, and the finally block clears them again.
  /// </summary>
  protected void OnAdvertisementReceived(BluetoothLEAdvertisementWatcher a, BluetoothLEAdvertisementReceivedEventArgs m) {

    try {

      advertisementArgs = m;
      advertisement = m.Advertisement;
      string pBdAddr = BleConvert.b(m.BluetoothAddress);
      string pName = advertisement.LocalName;
      // GetTxPower returns int.MinValue when the advertisement has no TX power section.
      int pRssi = m.RawSignalStrengthInDBm, pTxPwr = GetTxPower();
      // ParseServiceData also fills serviceData, which the ServiceData setting reads during the
      // event.
      string pSrvcIds = BleConvert.l(advertisement.ServiceUuids), pSrvcData = ParseServiceData(), pSrvcSoln = ParseServiceSolicitations();
      // Only the first manufacturer entry is reported; with none, the company ID is -1 and the
      // data is empty.
      int pManufCmpId = advertisement.ManufacturerData.Count > 0 ? advertisement.ManufacturerData[0].CompanyId : -1;
      byte[] pManufData = pManufCmpId > -1 ? BleConvert.j(advertisement.ManufacturerData[0].Data) : new Byte[] {};
      // Only the two connectable advertisement types count; scannable or non-connectable types
      // give false.
      bool pConnectable = m.AdvertisementType == BluetoothLEAdvertisementType.ConnectableDirected || m.AdvertisementType == BluetoothLEAdvertisementType.ConnectableUndirected;
      bool pScanResponse = m.AdvertisementType.HasFlag(BluetoothLEAdvertisementType.ScanResponse);

      // An empty local name triggers a device lookup when queryDeviceInfo is on; a failure or null
      // result keeps the empty name. This lookup is waited on inside the receive handler.
      if (queryDeviceInfo && pName.Length == 0) {

        BluetoothLEDevice pDevice = null;
        using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {

          try {
            pDevice = AsyncHelper.w(BluetoothLEDevice.FromBluetoothAddressAsync(m.BluetoothAddress), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
          } catch (System.Exception) {}
        }
        if (pDevice != null) pName = pDevice.Name;
      }

      RaiseAdvertisement(
        pBdAddr,
        pName,
        pRssi,
        pTxPwr,
        pSrvcIds,
        pSrvcData,
        pSrvcSoln,
        pManufCmpId,
        pManufData,
        pConnectable,
        pScanResponse
      );
    } catch (System.Exception ex) {
      j(ex);
    } finally {
      ClearAdvertisement();
      if (!disposing) FN();
    } 

  }

  /// <summary>
  /// Index a must be within the selected characteristics list; an out-of-range value throws from
  /// the list indexer.
  /// </summary>
  public bool RefreshTimeout(int a) {return IsNotifying(CaptureMasterThread()[a]);}

  /// <summary>
  /// An Aborted watcher raises error 603 with the platform error text; in every case StopScan is
  /// raised, with code 0 when the error is Success and 603 otherwise.
  /// </summary>
  protected void OnWatcherStopped(BluetoothLEAdvertisementWatcher a, BluetoothLEAdvertisementWatcherStoppedEventArgs m) {

    if (a.Status == BluetoothLEAdvertisementWatcherStatus.Aborted) RaiseError(603, "Scanning was aborted for the following reason: " + m.Error.ToString());
    else LogInfo(@"Scanning stopped.", @"Scanning");

    bool pBtSuccess = m.Error == BluetoothError.Success;
    RaiseStopScan(pBtSuccess ? 0 : 603, pBtSuccess ? "" : m.Error.ToString());
  }


  /// <summary>
  /// Only raises events on a real transition: offline to Connected raises Connected, online to
  /// Disconnected raises Disconnected. Repeated reports of the same state are ignored.
  /// </summary>
  private void OnConnectionStatusChanged(BluetoothLEDevice a, object m) {
    if (device == null) return;
    LogDebug(string.Format("System updated device connection status to \"{0}\".", device.ConnectionStatus.ToString()), @"Debug");
    if (IsOffline() && device.ConnectionStatus == BluetoothConnectionStatus.Connected) {
      SetOffline(false);
      RaiseConnected(0, @"Online");
    } else if (!IsOffline() && device.ConnectionStatus == BluetoothConnectionStatus.Disconnected) {
      SetOffline(true);
      RaiseDisconnected(0, @"Offline");
    }
  }

  protected void OnServicesChanged(BluetoothLEDevice a, object m) {
    if (device == null) return;
    LogVerbose(@"Server's services have changed.", @"Verbose");
    // An empty first argument here means the name did not change, only the services.
    RaiseServerUpdate("", m == null ? "" : m.ToString());
  }

  /// <summary>
  /// Both indexers use the current selection lists; an out-of-range index throws.
  /// </summary>
  public Byte[] ReadCachedDescriptorAt(int a) {return ReadCachedDescriptor(GetDescriptors()[a]);}

  public Byte[] ReadCachedCharacteristicAt(int a) {return ReadValue(CaptureMasterThread()[a]);}

  protected void OnNameChanged(BluetoothLEDevice a, object m) {
    if (device == null) return;
    LogVerbose(string.Format("Server's name has changed to {0}.", device.Name), @"Verbose");
    // An empty second argument means only the name changed.
    RaiseServerUpdate(device.Name, "");
  }
  
  /// <summary>
  /// Decodes the first TX power section with BleConvert.u; int.MinValue marks absence, which
  /// BuildAdvertisementRawData uses to omit that field.
  /// </summary>
  private int GetTxPower() {
    IReadOnlyList<BluetoothLEAdvertisementDataSection> pTxPowerCollection = advertisement.GetSectionsByType(BluetoothLEAdvertisementDataTypes.TxPowerLevel);
    return pTxPowerCollection.Count == 0 ? int.MinValue : BleConvert.u(pTxPowerCollection[0].Data);
  }

  /// <summary>
  /// Each service data section starts with the service UUID (16, 4 or 2 bytes for the three section
  /// types) and the rest is payload. For example a 5-byte 16-bit section yields a UUID from the
  /// first 2 bytes and a 3-byte payload. Sections shorter than their UUID length throw.
  /// </summary>
  private string ParseServiceData() {
    serviceData = new Dictionary<Guid, byte[]>();

    IReadOnlyList<BluetoothLEAdvertisementDataSection> pSrvcDataCollection = advertisement.GetSectionsByType(BluetoothLEAdvertisementDataTypes.ServiceData128BitUuids);
    foreach (BluetoothLEAdvertisementDataSection pSrvcDataSection in pSrvcDataCollection) {
      byte[] pByteData = BleConvert.j(pSrvcDataSection.Data);
      if (pByteData.Length < 16) throw new BleException(string.Format(@"Expected byte[] length to be at least 16, but instead is {0}.", pByteData.Length));
      byte[] pUuidBytes = new byte[16];
      System.Array.Copy(pByteData, pUuidBytes, 16);
      Guid pUuid = BleConvert.Y(pUuidBytes);
      pUuidBytes = new byte[pByteData.Length - 16];
      System.Array.Copy(pByteData, 16, pUuidBytes, 0, pByteData.Length - 16);
      serviceData.Add(pUuid, pUuidBytes);
    }

    pSrvcDataCollection = advertisement.GetSectionsByType(BluetoothLEAdvertisementDataTypes.ServiceData32BitUuids);
    foreach (BluetoothLEAdvertisementDataSection pSrvcDataSection in pSrvcDataCollection) {
      byte[] pByteData = BleConvert.j(pSrvcDataSection.Data);
      if (pByteData.Length < 4) throw new BleException(string.Format(@"Expected byte[] length to be at least 4, but instead is {0}.", pByteData.Length));
      byte[] pUuidBytes = new byte[4];
      System.Array.Copy(pByteData, pUuidBytes, 4);
      Guid pUuid = BleConvert.Y(pUuidBytes);
      pUuidBytes = new byte[pByteData.Length - 4];
      System.Array.Copy(pByteData, 4, pUuidBytes, 0, pByteData.Length - 4);
      serviceData.Add(pUuid, pUuidBytes);
    }

    pSrvcDataCollection = advertisement.GetSectionsByType(BluetoothLEAdvertisementDataTypes.ServiceData16BitUuids);
    foreach (BluetoothLEAdvertisementDataSection pSrvcDataSection in pSrvcDataCollection) {
      byte[] pByteData = BleConvert.j(pSrvcDataSection.Data);
      if (pByteData.Length < 2) throw new BleException(string.Format(@"Expected byte[] length to be at least 2, but instead is {0}.", pByteData.Length));
      byte[] pUuidBytes = new byte[2];
      System.Array.Copy(pByteData, pUuidBytes, 2);
      Guid pUuid = BleConvert.Y(pUuidBytes);
      pUuidBytes = new byte[pByteData.Length - 2];
      System.Array.Copy(pByteData, 2, pUuidBytes, 0, pByteData.Length - 2);
      serviceData.Add(pUuid, pUuidBytes);
    }

    // Returns the UUIDs of all parsed sections, 128-bit ones first, then 32-bit, then 16-bit.
    return BleConvert.l(serviceData.Keys);
  }

  /// <summary>
  /// Each solicitation section packs UUIDs back to back, so its length must be a whole multiple of
  /// the UUID size; for example a 6-byte 16-bit section yields three UUIDs. Repeats are skipped,
  /// keeping first-seen order.
  /// </summary>
  private string ParseServiceSolicitations() {
    List<Guid> psoGuids = new List<Guid>();

    IReadOnlyList<BluetoothLEAdvertisementDataSection> psoCollection = advertisement.GetSectionsByType(BluetoothLEAdvertisementDataTypes.ServiceSolicitation128BitUuids);
    foreach (BluetoothLEAdvertisementDataSection psoSection in psoCollection) {
      byte[] psoByteData = BleConvert.j(psoSection.Data);
      if (psoByteData.Length % 16 != 0) throw new BleException(string.Format(@"Expected byte[] length to be a multiple of 16, but instead is {0}.", psoByteData.Length));
      int psoSvsCount = psoByteData.Length / 16;
      for (int i = 0; i < psoSvsCount; i++) {
        byte[] psoUuidBytes = new byte[16];
        System.Array.Copy(psoByteData, i * 16, psoUuidBytes, 0, 16);
        Guid psoUuid = BleConvert.Y(psoUuidBytes);
        if (!psoGuids.Contains(psoUuid)) psoGuids.Add(psoUuid);
      }
    }

    psoCollection = advertisement.GetSectionsByType(BluetoothLEAdvertisementDataTypes.ServiceSolicitation32BitUuids);
    foreach (BluetoothLEAdvertisementDataSection psoSection in psoCollection) {
      byte[] psoByteData = BleConvert.j(psoSection.Data);
      if (psoByteData.Length % 4 != 0) throw new BleException(string.Format(@"Expected byte[] length to be a multiple of 4, but instead is {0}.", psoByteData.Length));
      int psoSvsCount = psoByteData.Length / 4;
      for (int i = 0; i < psoSvsCount; i++) {
        byte[] psoUuidBytes = new byte[4];
        System.Array.Copy(psoByteData, i * 4, psoUuidBytes, 0, 4);
        Guid psoUuid = BleConvert.Y(psoUuidBytes);
        if (!psoGuids.Contains(psoUuid)) psoGuids.Add(psoUuid);
      }
    }

    psoCollection = advertisement.GetSectionsByType(BluetoothLEAdvertisementDataTypes.ServiceSolicitation16BitUuids);
    foreach (BluetoothLEAdvertisementDataSection psoSection in psoCollection) {
      byte[] psoByteData = BleConvert.j(psoSection.Data);
      if (psoByteData.Length % 2 != 0) throw new BleException(string.Format(@"Expected byte[] length to be a multiple of 2, but instead is {0}.", psoByteData.Length));
      int psoSvsCount = psoByteData.Length / 2;
      for (int i = 0; i < psoSvsCount; i++) {
        byte[] psoUuidBytes = new byte[2];
        System.Array.Copy(psoByteData, i * 2, psoUuidBytes, 0, 2);
        Guid psoUuid = BleConvert.Y(psoUuidBytes);
        if (!psoGuids.Contains(psoUuid)) psoGuids.Add(psoUuid);
      }
    }

    return BleConvert.l(psoGuids);
  }

  /// <summary>
  /// An empty UUID collection asks for all root services; otherwise one uncached request is made
  /// per UUID and the results are concatenated. Each result passes through AddService, which may
  /// recurse.
  /// </summary>
  private IEnumerable<ServiceInfo> DiscoverRootServices(ICollection<Guid> a) {
    List<ServiceInfo> pDisoveredServices = new List<ServiceInfo>();

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {

      try {
        List<GattDeviceService> pDiscoveredGattServices = new List<GattDeviceService>();
        LogInfo("Beginning discovery of root services.", "Discovery");

        if (a.Count == 0) {
          LogVerbose("Attempting to discover all root services.", "Discovery");
          GattDeviceServicesResult pDiscoveredGattServicesResult = AsyncHelper.w(device.GetGattServicesAsync(BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
          CheckResult(pDiscoveredGattServicesResult.Status, pDiscoveredGattServicesResult.ProtocolError, "Discovery");
          pDiscoveredGattServices.AddRange(pDiscoveredGattServicesResult.Services);

        } else {
          foreach (Guid pUuid in a) {
            LogVerbose(string.Format("Attempting to discover root services with UUID \"{0}\".", pUuid), "Discovery");
            GattDeviceServicesResult pDiscoveredGattServicesResult = AsyncHelper.w(device.GetGattServicesForUuidAsync(pUuid, BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
            CheckResult(pDiscoveredGattServicesResult.Status, pDiscoveredGattServicesResult.ProtocolError, "Discovery");
            pDiscoveredGattServices.AddRange(pDiscoveredGattServicesResult.Services);
            LogDebug(string.Format("Discovered {0} root services with UUID \"{1}\".", pDiscoveredGattServicesResult.Services.Count, pUuid), "Discovery");
          }
        }

        // AddService returns the existing object for a rediscovered service, so the list holds one
        // entry per GATT result even when some were known.
        foreach (GattDeviceService pGattService in pDiscoveredGattServices) pDisoveredServices.Add(AddService(pGattService, null));

        LogInfo("Finished discovering root services.", "Discovery");
        LogVerbose(string.Format("Discovered {0} root services.", pDiscoveredGattServices.Count), "Discovery");

        return pDisoveredServices;

      } catch (System.Exception ex) {
        // After reporting with code 608 (unless RethrowFatal throws), the services added before
        // the failure are still returned.
        ReportError(ex, 1, "Error while discovering root services.", "Discovery", 608);
        return pDisoveredServices;
      }
    }
  }

  /// <summary>
  /// Same request pattern as DiscoverRootServices but against the given service's included
  /// services, linking each result to m as its parent.
  /// </summary>
  private IEnumerable<ServiceInfo> DiscoverIncludedServicesOf(ICollection<Guid> a, ServiceInfo m) {
    
    if (autoDiscoverIncluded) {
    // Cycle check: if A includes B and B includes A, the second visit of A finds the chain B, A
    // and throws 609 with "A < B < A". The throw happens before the try, so it is caught and
    // reported by the enclosing walk for B.
    if (includeChain.Contains(m.G)) {
        throw new BleException(609, "A cycle of included services was detected: " + m.G + " < " +string.Join(" < ", includeChain));
      }
      includeChain.Push(m.G);
    }

    List<ServiceInfo> pDisoveredServices = new List<ServiceInfo>();

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {

      try {

        List<GattDeviceService> pDiscoveredGattServices = new List<GattDeviceService>();
        LogInfo(string.Format("Beginning discovery of services included by service ID \"{0}\".", m.G), "Discovery");

        if (a.Count == 0) {
          LogVerbose("Attempting to discover all included services.", "Discovery");
          GattDeviceServicesResult pDiscoveredGattServicesResult = AsyncHelper.w(m.U.GetIncludedServicesAsync(BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
          CheckResult(pDiscoveredGattServicesResult.Status, pDiscoveredGattServicesResult.ProtocolError, "Discovery");
          pDiscoveredGattServices.AddRange(pDiscoveredGattServicesResult.Services);

        } else {
          foreach (Guid pUuid in a) {
            LogVerbose(string.Format("Attempting to discover included services with UUID \"{0}\".", pUuid), "Discovery");
            GattDeviceServicesResult pDiscoveredGattServicesResult = AsyncHelper.w(m.U.GetIncludedServicesForUuidAsync(pUuid, BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
            CheckResult(pDiscoveredGattServicesResult.Status, pDiscoveredGattServicesResult.ProtocolError, "Discovery");
            pDiscoveredGattServices.AddRange(pDiscoveredGattServicesResult.Services);
            LogDebug(string.Format("Discovered {0} included services with UUID \"{1}\".", pDiscoveredGattServicesResult.Services.Count, pUuid), "Discovery");
          }
        }

        foreach (GattDeviceService pGattService in pDiscoveredGattServices) {
          pDisoveredServices.Add(AddService(pGattService, m));
        }
        LogInfo(string.Format("Finished discovering services included by service ID \"{0}\".", m.G), "Discovery");
        LogVerbose(string.Format("Discovered {0} services included by service ID \"{1}\".", pDiscoveredGattServices.Count, m.G), "Discovery");

        return pDisoveredServices;

      } catch (System.Exception ex) {
        ReportError(ex, 1, string.Format("Error while discovering services included by service ID \"{0}\".", m.G), "Discovery", 608);
        return pDisoveredServices;
      } finally {
        // Popped whether the walk succeeds or fails, so each call removes only its own entry.
        if(autoDiscoverIncluded) includeChain.Pop();
      }
    }
  }

  /// <summary>
  /// Uncached; an empty UUID collection asks for every characteristic, otherwise one request per
  /// UUID. Errors are reported with code 608 and not rethrown unless fatal, so characteristics
  /// added before the failure remain.
  /// </summary>
  private void DiscoverCharacteristicsOf(ServiceInfo a, ICollection<Guid> m) {

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {

      try {

        List<GattCharacteristic> pDiscoveredGattChars = new List<GattCharacteristic>();
        LogInfo(string.Format("Beginning discovery of characteristics for service ID \"{0}\".", a.G), "Discovery");

        if (m.Count == 0) {
          LogVerbose("Attempting to discover all characteristics.", "Discovery");
          GattCharacteristicsResult pDiscoveredGattCharsResult = AsyncHelper.w(a.U.GetCharacteristicsAsync(BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
          CheckResult(pDiscoveredGattCharsResult.Status, pDiscoveredGattCharsResult.ProtocolError, "Discovery");
          pDiscoveredGattChars.AddRange(pDiscoveredGattCharsResult.Characteristics);

        } else {
          foreach (Guid pUuid in m) {
            LogVerbose(string.Format("Attempting to discover characteristics with UUID \"{0}\".", pUuid), "Discovery");
            GattCharacteristicsResult pDiscoveredGattCharsResult = AsyncHelper.w(a.U.GetCharacteristicsForUuidAsync(pUuid, BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
            CheckResult(pDiscoveredGattCharsResult.Status, pDiscoveredGattCharsResult.ProtocolError, "Discovery");
            pDiscoveredGattChars.AddRange(pDiscoveredGattCharsResult.Characteristics);
            LogDebug(string.Format("Discovered {0} characteristics with UUID \"{1}\".", pDiscoveredGattCharsResult.Characteristics.Count, pUuid), "Discovery");
          }
        }

        foreach (GattCharacteristic pGattChar in pDiscoveredGattChars) {
          AddCharacteristic(pGattChar, a);
        }

        LogInfo(string.Format("Finished discovering characteristics for service ID \"{0}\".", a.G), "Discovery");
        LogVerbose(string.Format("Discovered {0} characteristics for service ID \"{1}\".", pDiscoveredGattChars.Count, a.G), "Discovery");

      } catch (System.Exception ex) {
        ReportError(ex, 1, string.Format("Error while discovering characteristics for service ID \"{0}\".", a.G), "Discovery", 608);
      }
    }
  }
  
  /// <summary>
  /// With a UUID in s only descriptors of that UUID are requested, and failures are reported at
  /// debug level only. With null every descriptor is requested, failures are logged at info level,
  /// and Un is called after adding.
  /// </summary>
  private void DiscoverDescriptorsOf(ServiceInfo a, CharacteristicInfo m, Guid? s) {

    if (s != null) {

      string pDescrIdStr = BleConvert.i((Guid) s);
      using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
        using (CancellationTokenSource pDebugTokSrc = new CancellationTokenSource()) {

          try {

            LogDebug(string.Format("Trying to discover the \"{0}\" descriptor for characteristic ID \"{1}\".", pDescrIdStr, m.F), "Discovery");

            GattDescriptorsResult pDGDRes = AsyncHelper.w(m.h.GetDescriptorsForUuidAsync((Guid) s, BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
            CheckResult(pDGDRes.Status, pDGDRes.ProtocolError, "Debug");

            foreach (GattDescriptor pDescriptor in pDGDRes.Descriptors) AddDescriptor(pDescriptor, a, m);

            LogDebug(string.Format("Finished; discovered {0} \"{1}\" descriptors for characteristic ID \"{2}\".", pDGDRes.Descriptors.Count, pDescrIdStr, m.F), "Discovery");

          } catch (System.Exception ex) {
            ReportError(ex, 3, string.Format("Error while discovering \"{0}\" descriptors for characteristic ID \"{1}\".", pDescrIdStr, m.F), "Discovery", 608);
          }
        }
      }
      return;
    }

    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {

      try {

        LogInfo(string.Format("Beginning discovery of descriptors for characteristic ID \"{0}\".", m.F), "Discovery");
        LogVerbose("Attempting to discover all descriptors.", "Discovery");

        GattDescriptorsResult pDGDRes = AsyncHelper.w(m.h.GetDescriptorsAsync(BluetoothCacheMode.Uncached), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pDGDRes.Status, pDGDRes.ProtocolError, "Discovery");
  
        foreach (GattDescriptor pDescriptor in pDGDRes.Descriptors) AddDescriptor(pDescriptor, a, m);
  
        m.Un();
  
        LogInfo(string.Format("Finished discovering descriptors for characteristic ID \"{0}\".", m.F), "Discovery");
        LogVerbose(string.Format("Discovered {0} descriptors for characteristic ID \"{1}\".", pDGDRes.Descriptors.Count, m.F), "Discovery");

      } catch (System.Exception ex) {
        ReportError(ex, 1, string.Format("Error while discovering descriptors for characteristic ID \"{0}\".", m.F), "Discovery", 608);
      } 
    }
  }

  /// <summary>
  /// Service IDs come from the service attribute handle alone; for example handle 0x0010 gives
  /// "001000000000". A service already in services is reused rather than added again.
  /// </summary>
  private ServiceInfo AddService(GattDeviceService a, ServiceInfo m) {

    string pServiceId = MakeAttributeId(a.AttributeHandle, 0, 0);
    
    ServiceInfo pService;
    bool pAlreadyDiscovered = TryFindService(pServiceId, out pService);
    if (!pAlreadyDiscovered) {
      pService = new ServiceInfo(a, pServiceId);
      services.Add(pService);
      charsByService.Add(pService.G, new List<CharacteristicInfo>());
    }

    // With a parent, the parent's ID is added to pService.h and the child's ID to m.v, each at
    // most once.
    if (m != null) {
      if (!pService.h.Contains(m.G)) pService.h.Add(m.G);
      if (!m.v.Contains(pService.G)) m.v.Add(pService.G);
    }

    // Discovered type 0 is a service, 1 a characteristic and 2 a descriptor, as used across the
    // three Add methods.
    if (includeRediscovered || !pAlreadyDiscovered) RaiseDiscovered(0, pServiceId, "", "", pService.k(), pService.q());

    //recursively discover included services
    if (autoDiscoverIncluded) {
      // Recursion into included services happens before characteristic discovery; includeChain
      // guards against cycles during this recursion.
      DiscoverIncludedServicesOf(new List<Guid>(), pService);
    }

    //Automatically discover characteristics if desired.
    if (autoDiscoverChars) {
      DiscoverCharacteristicsOf(pService, new List<Guid>());
    }

    return pService;
  }

  /// <summary>
  /// The ID combines service and characteristic handles; for example 0x0010 and 0x0012 give
  /// "001000120000". charsByService[m.G] always exists because AddService created it.
  /// </summary>
  private void AddCharacteristic(GattCharacteristic a, ServiceInfo m) {
    string pCharId = MakeAttributeId(m.U.AttributeHandle, a.AttributeHandle, 0);

    List<CharacteristicInfo> pCharacteristics = charsByService[m.G];
    CharacteristicInfo pCharacteristic;
    bool pAlreadyDiscovered = TryFindCharacteristic(pCharId, pCharacteristics, out pCharacteristic);
    if (!pAlreadyDiscovered) {
      pCharacteristic = new CharacteristicInfo(this, a, pCharId);
      pCharacteristics.Add(pCharacteristic);
      descriptorsByChar.Add(pCharacteristic.F, new List<DescriptorInfo>());
    }

    if (includeRediscovered || !pAlreadyDiscovered) RaiseDiscovered(1, m.G, pCharacteristic.F, "", pCharacteristic.x(), pCharacteristic.Y());

    if (autoDiscoverDescriptors) {
      DiscoverDescriptorsOf(m, pCharacteristic, null);
    }
  }

  /// <summary>
  /// The ID combines all three handles; for example 0x0010, 0x0012 and 0x0014 give "001000120014".
  /// </summary>
  private void AddDescriptor(GattDescriptor a, ServiceInfo m, CharacteristicInfo s) {
    
    string pDescrId = MakeAttributeId(m.U.AttributeHandle, s.h.AttributeHandle, a.AttributeHandle);
    
    List<DescriptorInfo> pDescriptors = descriptorsByChar[s.F];
    DescriptorInfo pDescriptor;
    bool pAlreadyDiscovered = TryFindDescriptor(pDescrId, pDescriptors, out pDescriptor);
    if (!pAlreadyDiscovered) {
      pDescriptor = new DescriptorInfo(this, a, pDescrId);
      pDescriptors.Add(pDescriptor);
    }

    if (includeRediscovered || !pAlreadyDiscovered) RaiseDiscovered(2, m.G, s.F, pDescrId, pDescriptor.b(), pDescriptor.r());
  }

  /// <summary>
  /// m true reads uncached, logs at info level and rethrows failures after reporting; m false reads
  /// the cache, logs at debug level and turns failures into an empty array.
  /// </summary>
  private Byte[] ReadCharacteristic(CharacteristicInfo a, bool m) {
    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      try {

        if (m) LogInfo(string.Format("Reading value for characteristic ID \"{0}\".", a.F), "Read");
        else LogDebug(string.Format("Getting cached value for characteristic ID \"{0}\".", a.F), "Debug");

        BluetoothCacheMode pCacheMode = m ? BluetoothCacheMode.Uncached : BluetoothCacheMode.Cached;

        GattReadResult pReadResult = AsyncHelper.w(a.h.ReadValueAsync(pCacheMode), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pReadResult.Status, pReadResult.ProtocolError, m ? "Read" : "Debug");

        if (m) LogInfo(string.Format("Successfully read value for characteristic ID \"{0}\".", a.F), "Read");

        return BleConvert.j(pReadResult.Value);

      } catch (System.Exception ex) {
        if (m) {
          ReportError(ex, 1, string.Format("Failed to read value for characteristic ID \"{0}\".", a.F), "Read", 610);
          throw ex;
        } else {
          ReportError(ex, 3, string.Format("Failed to get cached value for characteristic ID \"{0}\".", a.F), "Debug", 610);
          return new byte[] {};
        }
      }
    }
  }

  private Byte[] ReadDescriptor(DescriptorInfo a, bool m) {
    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      try {

        if (m) LogInfo(string.Format("Reading value for descriptor ID \"{0}\".", a.S), "Read");
        else LogDebug(string.Format("Getting cached value for descriptor ID \"{0}\".", a.S), "Debug");

        BluetoothCacheMode pCacheMode = m ? BluetoothCacheMode.Uncached : BluetoothCacheMode.Cached;

        GattReadResult pReadResult = AsyncHelper.w(a.P.ReadValueAsync(pCacheMode), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pReadResult.Status, pReadResult.ProtocolError, m ? "Read" : "Debug");

        if (m) LogInfo(string.Format("Successfully read value for descriptor ID \"{0}\".", a.S), "Read");
        
        byte[] pDescrValue =  BleConvert.j(pReadResult.Value);
        
        // Reading a CCCD also refreshes subscribed for its characteristic, whose ID comes from the
        // descriptor ID. A missing cache entry counts as false. For example no entry plus a read
        // of {0x01, 0x00} stores true and raises Subscribed; an equal old and new state raises
        // nothing.
        if(a.b().Equals("00002902-0000-1000-8000-00805F9B34FB", StringComparison.OrdinalIgnoreCase)) {
        string charId = CharacteristicIdOf(a.S);bool wasSet;
        if(!subscribed.TryGetValue(charId, out wasSet)) wasSet=false;
        bool isSet=IsCccdSet(pDescrValue);
        subscribed[charId]=isSet;
        
          if (wasSet!=isSet) { //means we just found out the state.
              string pSrvcId = ServiceIdOf(charId);
              CharacteristicInfo pCharacteristic = GetCharacteristic(pSrvcId, charId);
              
              LogVerbose("Discovered that we are " + (isSet ? "subscribed to" : "unsubscribed from") + string.Format(@" characteristic ID ""{0}"".", pCharacteristic.F), @"Subscriptions");
                    if (isSet) this.RaiseSubscribed(pSrvcId, charId, pCharacteristic.x(), pCharacteristic.Y());
                    else this.RaiseUnsubscribed(pSrvcId, charId, pCharacteristic.x(), pCharacteristic.Y());
          }
        }
        
        return pDescrValue;

      } catch (System.Exception ex) {
        if (m) {
          ReportError(ex, 1, string.Format("Failed to read value for descriptor ID \"{0}\".", a.S), "Read", 610);
          throw ex;
        } else {
          ReportError(ex, 3, string.Format("Failed to get cached value for descriptor ID \"{0}\".", a.S), "Debug", 610);
          return new byte[] {};
        }
      }
    }
  }

  /// <summary>
  /// s true writes with response, s false without; failures are reported with code 611 and
  /// rethrown.
  /// </summary>
  private void WriteCharacteristic(CharacteristicInfo a, Byte[] m, bool s) {
    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      try {

        LogInfo((s ? "Writing" : "Posting") + string.Format(" value to characteristic ID \"{0}\".", a.F), "Write");

        GattWriteOption pWriteOption = s ? GattWriteOption.WriteWithResponse : GattWriteOption.WriteWithoutResponse;

        GattWriteResult pWriteResult = AsyncHelper.w(a.h.WriteValueWithResultAsync(BleConvert.w(m), pWriteOption), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pWriteResult.Status, pWriteResult.ProtocolError, "Write");

        LogInfo(@"Successfully " + (s ? "wrote" : "posted") + string.Format(@" value to characteristic ID ""{0}"".", a.F), @"Write");

      } catch (System.Exception ex) {
        ReportError(ex, 1, @"Failed to " + (s ? "write" : "post") + string.Format(@" value to characteristic ID ""{0}"".", a.F), @"Write", 611);
        throw ex;
      }
    }
  }

  private void WriteDescriptor(DescriptorInfo a, byte[] m) {
    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      try {

        LogInfo(string.Format("Writing value to descriptor ID \"{0}\".", a.S), "Write");

        GattWriteResult pWriteResult = AsyncHelper.w(a.P.WriteValueWithResultAsync(BleConvert.w(m)), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
        CheckResult(pWriteResult.Status, pWriteResult.ProtocolError, "Write");

        LogInfo(string.Format("Successfully wrote value to descriptor ID \"{0}\".", a.S), "Write");
        
        // A write to a CCCD updates subscribed from the bytes written, and raises Subscribed or
        // Unsubscribed only when the state differs from the cached one (missing counts as false).
        // This happens only after the write result is checked.
        if(a.b().Equals("00002902-0000-1000-8000-00805F9B34FB", StringComparison.OrdinalIgnoreCase)) {
        
        string charId = CharacteristicIdOf(a.S);
        bool wasSet;
        if(!subscribed.TryGetValue(charId, out wasSet)) wasSet=false;
        bool isSet=IsCccdSet(m);
        subscribed[charId]=isSet;
        
        if (wasSet!=isSet) {
              string pSrvcId = ServiceIdOf(charId);
              CharacteristicInfo pCharacteristic = GetCharacteristic(pSrvcId, charId);
              
              LogInfo("Successfully " + (isSet ? "subscribed to" : "unsubscribed from") + string.Format(@" characteristic ID ""{0}"".", pCharacteristic.F), @"Subscriptions");
                    if (isSet) this.RaiseSubscribed(pSrvcId, charId, pCharacteristic.x(), pCharacteristic.Y());
                    else this.RaiseUnsubscribed(pSrvcId, charId, pCharacteristic.x(), pCharacteristic.Y());
          }
        }
        
      } catch (System.Exception ex) {
        ReportError(ex, 1, string.Format("Failed to write value to descriptor ID \"{0}\".", a.S), "Write", 611);
        throw ex;
      }
    }
  }
  
  /// <summary>
  /// Linear, case-insensitive search returning the first match; the other two TryFind methods
  /// follow the same pattern.
  /// </summary>
  private bool TryFindService(string a, out ServiceInfo m) {
    m = null;
    foreach (ServiceInfo pService in services) {
      if (pService.G.Equals(a, StringComparison.OrdinalIgnoreCase)) {
        m = pService;
        return true;
      }
    }
    return false;
  }

  private bool TryFindCharacteristic(string a, List<CharacteristicInfo> m, out CharacteristicInfo s) {
    s = null;
    foreach (CharacteristicInfo pChar in m) {
      if (pChar.F.Equals(a, StringComparison.OrdinalIgnoreCase)) {
        s = pChar;
        return true;
      }
    }
    return false;
  }

  private bool TryFindDescriptor(string a, List<DescriptorInfo> m, out DescriptorInfo s) {
    s = null;
    foreach (DescriptorInfo pDescr in m) {
      if (pDescr.S.Equals(a, StringComparison.OrdinalIgnoreCase)) {
        s = pDescr;
        return true;
      }
    }
    return false;
  }

  private ServiceInfo GetService(string a) {
    ServiceInfo pService;
    if (!TryFindService(a, out pService)) {
      throw new BleException(601, string.Format("No service with the ID \"{0}\" has been discovered.", a));
    }
    return pService;
  }

  /// <summary>
  /// charsByService[a] throws KeyNotFoundException for an undiscovered service, which is why public
  /// callers check ContainsKey first to give a 601 error instead.
  /// </summary>
  private CharacteristicInfo GetCharacteristic(string a, string m) {
    CharacteristicInfo pCharacteristic;
    if (!TryFindCharacteristic(m, charsByService[a], out pCharacteristic)) {
      throw new BleException(601, string.Format("No characteristic with the ID \"{0}\" has been discovered for the service with ID \"{1}\".", m, a));
    }
    return pCharacteristic;
  }

  /// <summary>
  /// Same as GetCharacteristic: an unknown characteristic ID throws from the map indexer, not 601.
  /// </summary>
  private DescriptorInfo GetDescriptor(string a, string m) {
    DescriptorInfo pDescriptor;
    if (!TryFindDescriptor(m, descriptorsByChar[a], out pDescriptor)) {
      throw new BleException(601, string.Format("No descriptor with the ID \"{0}\" has been discovered for the characteristic with ID \"{1}\".", m, a));
    }
    return pDescriptor;
  }
  
  /// <summary>
  /// Returns "" outside the Advertisement event. Otherwise it builds a byte sequence from the event
  /// type, peer address type and 6-byte address, then the flags, TX power, first manufacturer entry
  /// and service UUIDs as length-prefixed fields, then the signal strength, and encodes it with
  /// AdvertisementEncoder.
  /// </summary>
  private String BuildAdvertisementRawData() {

    if (advertisementArgs == null || advertisement == null) return "";

    RawDataBuilder pAdvRawData = new RawDataBuilder();

    pAdvRawData.u(62);
    pAdvRawData.u(0);
    pAdvRawData.u(2);
    pAdvRawData.u(1);
    pAdvRawData.u((int) advertisementArgs.AdvertisementType);
    using (CancellationTokenSource pTokSrc = new CancellationTokenSource()) {
      BluetoothLEDevice pPeerDev = null;
      try {
        pPeerDev = AsyncHelper.w(BluetoothLEDevice.FromBluetoothAddressAsync(advertisementArgs.BluetoothAddress), GetConnectTimeout(), pTokSrc, () => WaitRemaining());
      } catch (System.Exception) {}
      // When the peer lookup fails, the address type Random is written.
      if (pPeerDev != null) pAdvRawData.u((int) pPeerDev.BluetoothAddressType);
      else pAdvRawData.u((int) BluetoothAddressType.Random);
      pAdvRawData.q(DataUtil.JU((long) advertisementArgs.BluetoothAddress, 6));
    }

    // pField is taken just before the field-length placeholder byte is appended, and is passed to
    // G once pFieldLength is known.
    int pField = pAdvRawData.bgj;
    byte pFieldLength = 0;

    pAdvRawData.u(0);
    if (advertisement.Flags.HasValue && advertisement.Flags.Value != BluetoothLEAdvertisementFlags.None) {
      pAdvRawData.u(2);
      pAdvRawData.u(1);
      pAdvRawData.u((int) advertisement.Flags.Value);
      // Each field adds its length byte, type byte and data to pFieldLength; flags and TX power
      // add 3 each.
      pFieldLength += 3;
    }

    int pTxPower = GetTxPower();
    if (pTxPower != int.MinValue) {
      pAdvRawData.u(2);
      pAdvRawData.u(10);
      pAdvRawData.u(pTxPower);
      pFieldLength += 3;
    }

    if (advertisement.ManufacturerData.Count > 0) {

      Byte[] pManufData = BleConvert.j(advertisement.ManufacturerData[0].Data);
      pAdvRawData.u(3 + pManufData.Length);
      pAdvRawData.u(255);
      pAdvRawData.q(DataUtil.JU(advertisement.ManufacturerData[0].CompanyId, 2));
      pAdvRawData.q(pManufData);
      // 4 plus the data length: length byte, type byte, 2-byte company ID and the data. For
      // example 5 data bytes add 9.
      pFieldLength += (byte) (4 + pManufData.Length);
    }

    if (advertisement.ServiceUuids.Count > 0) {
      pAdvRawData.u(advertisement.ServiceUuids.Count * 2 + 1);
      pAdvRawData.u(3);
      for (int i = 0; i < advertisement.ServiceUuids.Count; i++) {
        pAdvRawData.q(DataUtil.JU(BluetoothUuidHelper.TryGetShortId(advertisement.ServiceUuids[i]).Value, 2));
      }
      // Each UUID is written as 2 bytes, plus length and type bytes; 3 UUIDs add 8.
      pFieldLength += (byte) (advertisement.ServiceUuids.Count * 2 + 2);
    }

    pAdvRawData.G(pField, pFieldLength);
    // The 12 counts the bytes appended after the second one apart from the fields: four single
    // bytes, the 6 address bytes, the field-length byte and the signal byte. With 6 field bytes
    // the value is 18.
    pAdvRawData.G(1, (byte)(pFieldLength + 12));
    pAdvRawData.u(advertisementArgs.RawSignalStrengthInDBm);

    AdvertisementEncoder pFinalData = new AdvertisementEncoder();
    pFinalData.OM(pAdvRawData.k());
    return pFinalData.N();
  }

  /// <summary>
  /// For example with logLevel 2, info and verbose messages pass and debug messages are dropped;
  /// with logLevel 0 nothing is logged.
  /// </summary>
  private void WriteLog(int a, string m, string s) {
    if (a > logLevel) return;
    RaiseLog(a, m, s);
  }
  
    public void LogInfo(string a, string m) {WriteLog(1, a, m);}
  
    public void LogVerbose(string a, string m) {WriteLog(2, a, m);}
  
    public void LogDebug(string a, string m) {WriteLog(3, a, m);}

  /// <summary>
  /// The status is always logged at info level before BleConvert.H; a null protocol error is logged
  /// and passed as 0.
  /// </summary>
  private void CheckResult(GattCommunicationStatus a, Byte? m, string s) {
    LogInfo(string.Format("BLE Result Status: {0} (Protocol Code: {1}).", a.ToString(), m ?? 0), s);
    BleConvert.H(a, m ?? 0);
  }

  /// <summary>
  /// Needs both a device object and the online state, so a device that dropped its link also fails
  /// with 605.
  /// </summary>
  private void EnsureConnected() {
    if (device == null || IsOffline()) throw new BleException(605, "You must be connected to a server to perform the requested action.");
  }

  private void EnsureInAdvertisement(String a) {
    if (advertisement == null) throw new BleException(602, string.Format(@"The {0} setting is only usable within the Advertisement event handler.", a));
  }

  /// <summary>
  /// A flattened aggregate with a single inner exception is replaced by that exception; with
  /// several it stays an aggregate.
  /// </summary>
  private Exception Unwrap(AggregateException a) {
    a = a.Flatten();
    if (a.InnerExceptions.Count == 1) return a.InnerException;
    else return a;
  }

  /// <summary>
  /// Only a BleException with code 201 is rethrown, including one nested at any depth inside
  /// aggregates; everything else returns normally.
  /// </summary>
  private void RethrowFatal(System.Exception a) {
    if (a is AggregateException) {
      foreach (System.Exception ex in ((AggregateException) a).Flatten().InnerExceptions) RethrowFatal(ex);
    } else if (a is BleException && ((BleException) a).ErrorCode() == 201) throw a;
  }

  private void ReportError(System.Exception a, int m, string s, string y, int @as) {

    if (m == 1) LogInfo(s, y);
    else if (m == 2) LogVerbose(s, y);
    else if (m == 3) LogDebug(s, y);

    if (a is AggregateException) a = Unwrap((AggregateException) a);

    LogDebug(a.ToString(), y);

    RethrowFatal(a);

    if (a is BleException) RaiseError(((BleException) a).ErrorCode(), a.Message);
    else RaiseError(@as, a.Message);
  }

  /// <summary>
  /// True when either of the two lowest bits of the first byte is set; an empty array is false. For
  /// example {0x02, 0x00} is true and {0x00, 0x00} false.
  /// </summary>
  private static bool IsCccdSet(Byte[] a) {return a.Length > 0 && ((a[0] & 1) == 1 || (a[0] & 2) == 2);}

  /// <summary>
  /// Each handle becomes four uppercase hex digits, giving a 12-character ID. A zero service
  /// handle, or a descriptor handle without a characteristic handle, throws.
  /// </summary>
  private static string MakeAttributeId(UInt16 a, UInt16 m, UInt16 s) {
    if (a == 0) throw new BleException(@"Must supply a non-zero service handle.");
    if (m == 0 && s > 0) throw new BleException(@"Must supply a non-zero characteristic handle to supply a non-zero descriptor handle.");
    return a.ToString("X4") + m.ToString("X4") + s.ToString("X4");
  }
  
  /// <summary>
  /// Keeps the service handle part and zeroes the rest; "001000120014" gives "001000000000".
  /// </summary>
  private static string ServiceIdOf(string a) {
    return a.Substring(0, 4) + "00000000";
  }

  /// <summary>
  /// Keeps service and characteristic handles; "001000120014" gives "001000120000".
  /// </summary>
  private static string CharacteristicIdOf(string a) {
    return a.Substring(0, 8) + "0000";
  }
  
  /// <summary>
  /// Lists every service with &gt;, its characteristics with &gt;&gt; and their descriptors with
  /// &gt;&gt;&gt;, one line each, quoting the second label only when non-empty. Subscribed prints
  /// false when the state is unknown.
  /// </summary>
  private string GetGattTreeInfo() {
    StringBuilder pGattTreeSb = new StringBuilder().AppendLine("GATT Object Tree Info [>Services, >>Characteristics, >>>Descriptors]:");
    string pConMsg = "";

    foreach (ServiceInfo service in services) {
      pGattTreeSb.Append('>').Append(service.k()).Append(' ');
      pConMsg = service.q();
      if (pConMsg.Length > 0) pGattTreeSb.Append('"').Append(pConMsg).Append("\" ");
      pGattTreeSb.Append("[ID=").Append(service.G).Append(", ParentSvcIds=\"").Append(service.b()).Append("\", IncludedSvcIds=\"").Append(service.i()).AppendLine("\"]");

      foreach (CharacteristicInfo characteristic in charsByService[service.G]) {
        pGattTreeSb.Append(">>").Append(characteristic.x()).Append(' ');
        pConMsg = characteristic.Y();
        if (pConMsg.Length > 0) pGattTreeSb.Append('"').Append(pConMsg).Append("\" ");
        pGattTreeSb.Append("[ID=").Append(characteristic.F).Append(", Flags=").Append("0x").Append(characteristic.UU().ToString("X")).Append(" (").Append(characteristic.US()).Append(')').Append(", Subscribed=").Append(subscribed.ContainsKey(characteristic.F) && subscribed[characteristic.F]).Append(", UserDescr=\"").Append(characteristic.h.UserDescription).Append("\", VFCount=").Append(characteristic.h.PresentationFormats.Count).AppendLine("]");

        foreach (DescriptorInfo descriptor in descriptorsByChar[characteristic.F]) {
          pGattTreeSb.Append(">>>").Append(descriptor.b()).Append(' ');
          pConMsg = descriptor.r();
          if (pConMsg.Length > 0) pGattTreeSb.Append('"').Append(pConMsg).Append("\" ");
          pGattTreeSb.Append("[ID=").Append(descriptor.S).AppendLine("]");
        }
      }
    }

    return pGattTreeSb.ToString();
  }

  /// <summary>
  /// Every Raise method forwards to the owner only while component is non-null, so after XU or
  /// without an IBleComponent owner all events are silently dropped.
  /// </summary>
  public void RaiseAdvertisement(String a, String m, int s, int y, String @as, String by, String ce, int @do, Byte[] fb, bool fc, bool fd) {if(component!=null)component.FireAdvertisement(a,m,s,y,@as,by,ce,@do,fb,fc,fd);}
  public void RaiseConnected(int a, String m) {if(component!=null)component.FireConnected(a,m);}
  public void RaiseDisconnected(int a, String m) {if(component!=null)component.FireDisconnected(a,m);}
  public void RaiseDiscovered(int a, String m, String s, String y, String @as, String by) {if(component!=null)component.FireDiscovered(a,m,s,y,@as,by);}
  public void RaiseError(int a, String m) {if(component!=null)component.FireError(a,m);}
  public void RaiseLog(int a, String m, String s) {if(component!=null)component.FireLog(a,m,s);}
  public void RaiseServerUpdate(String a, String m) {if(component!=null)component.FireServerUpdate(a,m);}
  public void RaiseStartScan(String a) {if(component!=null)component.FireStartScan(a);}
  public void RaiseStopScan(int a, String m) {if(component!=null)component.FireStopScan(a,m);}
  public void RaiseSubscribed(String a, String m, String s, String y) {if(component!=null)component.FireSubscribed(a,m,s,y);}
  public void RaiseUnsubscribed(String a, String m, String s, String y) {if(component!=null)component.FireUnsubscribed(a,m,s,y);}
  public void RaiseValue(String a, String m, String s, String y, String @as, Byte[] by) {if(component!=null)component.FireValue(a,m,s,y,@as,by);}
  public void RaiseWriteResponse(String a, String m, String s, String y, String @as) {if(component!=null)component.FireWriteResponse(a,m,s,y,@as);}

}

}
#pragma warning restore 1591
