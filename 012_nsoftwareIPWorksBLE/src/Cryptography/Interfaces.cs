/*
 * Declares contracts only, with no implementations. They cover characteristic access in blocking
 * and Task-based forms, a large property accessor, sources that expose BigNumber parts and raw
 * bytes, and symmetric, DSA and RSA cryptography. Hash and buffer helpers are also declared, along
 * with an event sink for advertisement, connection, discovery and value events. Several contracts
 * are assembled from small interfaces such as IByteSource, IBufferProvider, IChannelProvider and
 * IRecordProvider, combined with PublicKey or PublicKeyInfo. Some pairs declare the same members,
 * such as IDescriptiveProperties and ISerializableProperties, or ICipherEngine and IBufferCipher
 * under one renamed method.
 */
using System;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Windows.Storage.Streams;
namespace nsoftware.IPWorksBLE.Cryptography
{
   /// <summary>
   /// Blocking counterpart of IAsyncGattClient: the same six operations, keyed by
   /// CharacteristicInfo instead of Characteristic2, with results returned directly instead of
   /// through Task.
   /// </summary>
   internal interface IGattOperations
   {
      void WriteBuffer(CharacteristicInfo characteristic, IBuffer buffer);
      byte[] ReadValue(CharacteristicInfo characteristic);
      bool IsNotifying(CharacteristicInfo characteristic);
      void SetNotify(CharacteristicInfo characteristic, bool enabled);
      void WriteString(CharacteristicInfo characteristic, string value);
      void SetDescriptor(CharacteristicInfo characteristic, string value);
   }

   /// <summary>
   /// Has exactly the same two members as ISerializableProperties, so one class can satisfy both
   /// interfaces with a single pair of public methods.
   /// </summary>
   internal interface IDescriptiveProperties
   {
      string[] GetDescriptiveProps();
      bool GetShouldSerialize();
   }

   /// <summary>
   /// Mostly Get/Set pairs over one value each, but not every member is paired. GetUseEncryption,
   /// GetIsAdvertising and GetIsScanning have no setter, and SetAutoConnect and SetAllowPairing
   /// have no getter, so not every value set through this interface can be read back through it.
   /// </summary>
   internal interface IPropertyAccessor
   {
      object GetTag();
      void SetTag(object value);
      string GetUserName();
      void SetUserName(string value);
      int GetTimeout();
      void SetTimeout(int value);
      string GetDescription();
      void SetDescription(string value);
      int GetMaxRetries();
      void SetMaxRetries(int value);
      int GetPort();
      void SetPort(int value);
      string GetProfile();
      void SetProfile(string value);
      bool GetEnabled();
      void SetEnabled(bool value);
      bool GetAutoReconnect();
      void SetAutoReconnect(bool value);
      int GetMtu();
      void SetMtu(int value);
      int GetScanInterval();
      void SetScanInterval(int value);
      int GetScanWindow();
      void SetScanWindow(int value);
      bool GetUseEncryption();
      bool GetIsAdvertising();
      void SetAutoConnect(bool value);
      bool GetIsScanning();
      void SetSecure(bool value);
      long GetTimestamp();
      void SetTimestamp(long value);
      bool GetIsSecure();
      void SetNotifyOnChange(bool value);
      bool GetIsBonded();
      void SetAllowPairing(bool value);
      bool GetNotifyOnChange();
      void SetAcceptAll(bool value);
      int GetRssi();
      void SetPriority(int value);
      bool GetAcceptAll();
      void SetRequireAuth(bool value);
      int GetPriority();
      void SetTxPower(int value);
      bool GetRequireAuth();
      void SetEncryptionRequired(bool value);
      bool GetIsTxPowerSet();
      void SetDebugMode(bool value);
      int GetLatency();
      void SetLatency(int value);
      bool GetIsDebug();
      void SetVerbose(bool value);
      bool GetIsReadOnly();
      void SetCacheEnabled(bool value);
      bool GetIsVerbose();
      void SetLogEnabled(bool value);
      int GetCacheSize();
      void SetLogLevel(int value);
      int GetLogLevel();
      void SetBufferSize(int value);
      int GetBufferSize();
      void SetQueueDepth(int value);
      int GetQueueDepth();
      void SetPayloadLength(int value);
      byte[] GetPayload();
      void SetPayload(byte[] value);
      int GetPayloadLength();
      void SetRetryCount(int value);
      bool GetIsValid();
      void SetIsStrict(bool value);
      bool GetIsRetryPending();
      void SetReliable(bool value);
      bool GetIsStrict();
      void SetIndicate(bool value);
      bool GetIsReliable();
      void SetSubscribed(bool value);
      bool GetIsIndicate();
      void SetWriteNoResponse(bool value);
      void ClearSubscription();
      void SetNotifyRequested(bool value);
      void SetFlags(bool first, bool second);
      void SetData(byte[] data);
      /// <summary>
      /// WriteRange and WriteBlock take an array with an offset and count, and WriteBlock adds an
      /// int flags value; WriteAt takes a position instead.
      /// </summary>
      void WriteRange(byte[] data, int offset, int count);
      void WriteBlock(byte[] data, int offset, int count, int flags);
      int GetMaxWriteLength();
      void LoadBytes(byte[] data);
      void Flush();
      void SetSession(ISecurityContext session);
      ISecurityContext GetSession();
      void Reset();
      void SetLastError(BleException error);
      /// <summary>
      /// Errors are passed in as BleException objects through three separate members: SetLastError,
      /// SetFailure and RaiseError.
      /// </summary>
      void SetFailure(BleException error);
      void SendBytes(byte[] data, bool eol);
      void RaiseError(BleException error);
      void CloseSession();
      void WriteAt(int position, byte[] data);
   }

   /// <summary>
   /// PublicKey must be an interface, since an interface can only extend other interfaces; this
   /// contract adds one BigNumber on top of the inherited bytes and buffer.
   /// </summary>
   internal interface IPrimaryBufferSource : PublicKey, IByteSource, IBufferProvider
   {
      BigNumber GetPrimaryBuffer();
   }

   /// <summary>
   /// Shares PublicKey and IByteSource with IPrimaryBufferSource but takes IChannelProvider in
   /// place of IBufferProvider.
   /// </summary>
   internal interface ISecondaryBufferSource : IChannelProvider, PublicKey, IByteSource
   {
      BigNumber GetSecondaryBuffer();
   }

   internal interface IBufferProvider
   {
      BigNumber GetBuffer();
   }

   internal interface IByteSource
   {
      byte[] GetBytes();
   }

   internal interface IChannelProvider
   {
      IChannelSet GetChannels();
   }

   internal interface IChannelSet
   {
      BigNumber GetReadChannel();
      BigNumber GetWriteChannel();
      BigNumber GetNotifyChannel();
   }

   /// <summary>
   /// Like IRecordSource, it declares GetSource on top of PublicKeyInfo and IByteSource; the two
   /// differ only in IBufferProvider versus IRecordProvider.
   /// </summary>
   internal interface IBufferedSource : PublicKeyInfo, IByteSource, IBufferProvider
   {
      BigNumber GetSource();
   }

   internal interface IRecordProvider
   {
      RecordSet GetRecord();
   }

   /// <summary>
   /// IBufferedSource already brings in PublicKeyInfo, IByteSource and IBufferProvider. An
   /// implementer therefore supplies GetBytes, GetBuffer, GetSource and the six BigNumber parts
   /// declared here, plus whatever PublicKeyInfo requires.
   /// </summary>
   internal interface IExtendedSource : IBufferedSource, PublicKeyInfo, IByteSource, IBufferProvider
   {
      BigNumber GetHeader();
      BigNumber GetPayloadPart();
      BigNumber GetTrailer();
      BigNumber GetChecksum();
      BigNumber GetPadding();
      BigNumber GetFooter();
   }

   internal interface IQueuedSource : IChannelProvider, PublicKeyInfo, IByteSource
   {
      BigNumber GetPending();
   }

   internal interface IKeyedSource : PublicKey, IByteSource, IRecordProvider
   {
      KeyMaterial GetKeyMaterial();
   }

   /// <summary>
   /// Same shape as IBufferCipher, whose EncryptInPlace matches TransformBlock here. Initialize
   /// takes CipherMode and PaddingMode from System.Security.Cryptography, and the data methods take
   /// an offset and count into the input array.
   /// </summary>
   internal interface ICipherEngine
   {
      void Initialize(string algorithm, byte[] key, byte[] iv, bool encrypt, CipherMode mode, PaddingMode padding, string options);
      byte[] Encrypt(byte[] data, int offset, int count, bool final);
      byte[] Decrypt(byte[] data, int offset, int count, bool final);
      /// <summary>
      /// Unlike the other data methods, it takes a caller-supplied output array and returns void.
      /// </summary>
      void TransformBlock(byte[] data, int offset, byte[] output, bool final);
      byte[] EncryptBlock(byte[] data, int offset, int count, bool final);
      byte[] DecryptBlock(byte[] data, int offset, int count, bool final);
   }

   /// <summary>
   /// Sign and VerifyDetached take a hashed flag and an extra byte array that Verify lacks, and
   /// Unwrap takes iv and tag arrays that Wrap does not.
   /// </summary>
   internal interface ICryptoProvider
   {
      void SetKey(EcKeyData key);
      void Reset();
      EcKeyData GetKey();
      EcKeyData GenerateKey(int keySize);
      void SetKeySize(int keySize);
      byte[] ComputeHash(byte[] data);
      bool Verify(byte[] data, byte[] signature);
      byte[] Sign(byte[] data, bool hashed, byte[] extra);
      bool VerifyDetached(byte[] data, byte[] signature, bool hashed, byte[] extra);
      byte[] Wrap(EcKeyData key, int keySize, byte[] data, byte[] info, byte[] salt);
      byte[] Unwrap(EcKeyData key, string algorithm, byte[] data, byte[] info, byte[] salt, byte[] iv, byte[] tag);
   }

   /// <summary>
   /// Built on the framework's DSAParameters struct; SignData names its hash algorithm as a string
   /// and adds an int format code.
   /// </summary>
   internal interface IDsaSigner
   {
      void SetParameters(DSAParameters parameters);
      void ClearKeys();
      DSAParameters GetParameters();
      DSAParameters GenerateParameters(int keySize);
      byte[] SignData(byte[] data, string hashAlgorithm, int format);
      bool VerifyData(byte[] data, byte[] signature, string hashAlgorithm);
   }

   internal interface IBlockTransform
   {
      void AddPart(string name, byte[] data);
      void Write(byte[] data, int offset, int count, bool final);
      void Finish();
      byte[] GetHash();
   }

   /// <summary>
   /// Extending ICryptoTransform, which already extends IDisposable, means implementers also
   /// provide TransformBlock, TransformFinalBlock, InputBlockSize, OutputBlockSize,
   /// CanTransformMultipleBlocks, CanReuseTransform and Dispose.
   /// </summary>
   internal interface ICryptoTransformEx : ICryptoTransform, IDisposable
   {
      byte[] GetFinalBlock();
      void SetIV(byte[] iv);
   }

   internal interface IChainedBuffer
   {
      void SetLabel(string label);
      void Append(byte[] data, int offset, int count, bool final);
      void Reset();
      byte[] Snapshot();
      /// <summary>
      /// Returns another IChainedBuffer, so instances can be linked into a chain.
      /// </summary>
      IChainedBuffer Next();
   }

   /// <summary>
   /// Uses the framework's RSAParameters. Encrypt and Decrypt select OAEP through useOaep with a
   /// label and hash names, Sign and Verify select PSS through usePss with a salt length, and
   /// Verify also takes a hashed flag.
   /// </summary>
   internal interface IRsaCipher
   {
      void SetParameters(RSAParameters parameters);
      void Reset();
      RSAParameters GetParameters();
      RSAParameters GenerateParameters(int keySize);
      byte[] Encrypt(byte[] data, bool useOaep, byte[] label, string hashAlgorithm, string mgfHashAlgorithm);
      byte[] Decrypt(byte[] data, bool useOaep, byte[] label, string hashAlgorithm, string mgfHashAlgorithm);
      byte[] Sign(byte[] data, string hashAlgorithm, bool usePss, string mgfHashAlgorithm, int saltLength);
      bool Verify(byte[] data, byte[] signature, string hashAlgorithm, bool usePss, string mgfHashAlgorithm, int saltLength, bool hashed);
   }

   internal interface IAsyncRequestHandler
   {
      Task<byte[]> ExecuteAsync(Descriptor2 descriptor);
   }

   internal interface IStatusNotifier
   {
      /// <summary>
      /// Two overloads let a status code be reported with or without a description.
      /// </summary>
      void Notify(int code, string description);
      void Notify(int code);
   }

   internal interface IBufferStream
   {
      void Write(byte[] data, int offset, int count);
      byte[] ReadAll();
      long GetLength();
   }

   /// <summary>
   /// One method per event, each passing plain values; FireAdvertisement alone carries eleven
   /// arguments, from the RSSI and TX power to manufacturer data and scan-response flag.
   /// </summary>
   internal interface IEventSink
   {
      void FireAdvertisement(string serverId, string name, int rssi, int txPower, string serviceUuids, string servicesWithData, string solicitedServiceUuids, int manufacturerCompanyId, byte[] manufacturerData, bool isConnectable, bool isScanResponse);
      void FireConnected(int statusCode, string description);
      void FireDisconnected(int statusCode, string description);
      /// <summary>
      /// FireDiscovered, FireValue and FireWriteResponse carry service, characteristic and
      /// descriptor ids together, while FireSubscribed and FireUnsubscribed carry no descriptor id.
      /// </summary>
      void FireDiscovered(int gattType, string serviceId, string characteristicId, string descriptorId, string uuid, string description);
      void FireError(int errorCode, string description);
      void FireLog(int logLevel, string message, string logType);
      void FireServerUpdate(string name, string changedServices);
      void FireStartScan(string serviceUuids);
      void FireStopScan(int errorCode, string errorDescription);
      void FireSubscribed(string serviceId, string characteristicId, string uuid, string description);
      void FireUnsubscribed(string serviceId, string characteristicId, string uuid, string description);
      void FireValue(string serviceId, string characteristicId, string descriptorId, string uuid, string description, byte[] value);
      void FireWriteResponse(string serviceId, string characteristicId, string descriptorId, string uuid, string description);
   }

   internal interface ISerializableProperties
   {
      string[] GetDescriptiveProps();
      bool GetShouldSerialize();
   }

   internal interface IIdentified
   {
      int GetHandle();
   }

   internal interface IRecordSource : PublicKeyInfo, IByteSource, IRecordProvider
   {
      BigNumber GetSource();
   }

   /// <summary>
   /// Task-based mirror of IGattOperations keyed by Characteristic2; WriteBuffer is the one member
   /// that stays synchronous and returns void.
   /// </summary>
   internal interface IAsyncGattClient
   {
      void WriteBuffer(Characteristic2 characteristic, IBuffer buffer);
      Task<byte[]> ReadValueAsync(Characteristic2 characteristic);
      Task<bool> IsNotifyingAsync(Characteristic2 characteristic);
      Task SetNotifyAsync(Characteristic2 characteristic, bool enabled);
      Task WriteStringAsync(Characteristic2 characteristic, string value);
      Task SetDescriptorAsync(Characteristic2 characteristic, string value);
   }

   internal interface IBufferCipher
   {
      void Initialize(string algorithm, byte[] key, byte[] iv, bool encrypt, CipherMode mode, PaddingMode padding, string options);
      byte[] Encrypt(byte[] data, int offset, int count, bool final);
      byte[] Decrypt(byte[] data, int offset, int count, bool final);
      void EncryptInPlace(byte[] data, int offset, byte[] output, bool final);
      byte[] EncryptBlock(byte[] data, int offset, int count, bool final);
      byte[] DecryptBlock(byte[] data, int offset, int count, bool final);
   }
}
