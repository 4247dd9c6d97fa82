/*
 * Base for components that keeps timeout bookkeeping, a stack of master threads for event
 * synchronization, a GUI-availability flag and a recording of traffic in Expect-script form. The
 * inherited lock object crr guards timeout, interrupt and GUI state: setters and interrupts pulse
 * it, and waits sleep on it in slices of at most 20. XD reads and writes these settings by name,
 * and RecordCommand feeds escaped data to a file, an in-memory buffer, or both.
 */
using System;
using System.Threading;

namespace nsoftware.IPWorksBLE.Cryptography {
	class ComponentBase : EmptyBytes {
		static bool guiDefault = true;
		protected internal bool UseDaemonThreads = true;
		protected internal WorkerHandle WorkerHandle = null;
		internal static String [] ProtocolKeywords = new String [] {"CLIENT", "SERVER", "INFO"};
		protected internal int Timeout = 0;
		protected internal long TimeoutStartTicks = 0L;
		protected internal bool AbsoluteTimeout = false;
		protected internal int TimeoutMultiplier = 1000;
		protected internal int PendingBytes = 0;
		protected internal long LastWriteTicks = 0L;
		protected internal Thread MasterThread = null;
		ObjectList masterThreadStack = new ObjectList();
		protected internal bool SynchronizeEvents = false;
		bool useMasterThread = true;
		bool guiAvailable = false;
		bool useCustomEventQueue = true;
		String recordToFile = "";
		RecordingFile recordFile = null;
		protected internal ByteBuffer RecordBuffer = null;
		String threadCulture = "";
		String threadUICulture = "";
		int logLevel = 1;

		static bool httpContextChecked = false;
		static Object httpContext = null;

		/// <summary>
		/// Starts GUI availability from whether the current thread has a SynchronizationContext,
		/// falling back to the static guiDefault if reading it throws. A BleException from XE is
		/// swallowed so that construction goes on.
		/// </summary>
		internal ComponentBase(Object owner) : base(owner) {
			try {
				try {
					XE(System.Threading.SynchronizationContext.Current != null);
					return;
				} catch(Exception) {
				}
				XE(guiDefault);
			} catch(BleException) {
			}
		}

		protected internal void SetUseMasterThread(bool value) {
			useMasterThread = value;
		}

		protected internal bool GetUseMasterThread() {
			return useMasterThread;
		}

		protected internal void SetSynchronizeEvents(bool value) {
			SynchronizeEvents = value;
		}

		protected internal bool GetSynchronizeEvents() {
			return SynchronizeEvents;
		}

		public virtual int GetLogLevel() {
			return logLevel;
		}
		public virtual void SetLogLevel(int value) {
			logLevel = value;
		}

		internal void CaptureMasterThread() {
			if(useMasterThread) {
				SetMasterThread(SystemHelper.CurrentThread());
			}
		}
		/// <summary>
		/// Pushes the old thread, which may be null, only when the thread changes, so that
		/// RestoreMasterThread can pop back. Setting the same thread twice pushes nothing.
		/// </summary>
		internal void SetMasterThread(Thread thread) {
			if(MasterThread != thread) {
				masterThreadStack.Add(MasterThread);
				MasterThread = thread;
			}
		}

		/// <summary>
		/// Pops the most recently replaced thread; an empty stack leaves MasterThread null.
		/// </summary>
		internal virtual void RestoreMasterThread() {
			if(masterThreadStack.Count > 0) {
				MasterThread = (Thread)masterThreadStack[masterThreadStack.Count-1];
				masterThreadStack.RemoveAt(masterThreadStack.Count-1);
			}
			else {
				MasterThread = null;
			}
		}

		public String GetThreadCulture() {
			return threadCulture;
		}
		public void SetThreadCulture(String value) {
			threadCulture = value;
		}
		public String GetThreadUICulture() {
			return threadUICulture;
		}
		public void SetThreadUICulture(String value) {
			threadUICulture = value;
		}

		/// <summary>
		/// Each branch returns the current value as text when config.Y() holds. Otherwise it
		/// applies the value and returns "". Unmatched names go to the base class.
		/// </summary>
		protected internal override String XD(ConfigLine config) {
			if(config.u("AbsoluteTimeout")) {
				if(config.Y()) {
					return IsAbsoluteTimeout().ToString();
				}
				SetAbsoluteTimeout(config.d());
			}
			else if (config.u("UseMasterThread")) {
				if(config.Y()) {
					return GetUseMasterThread().ToString();
				}
				SetUseMasterThread(config.d());
			}
			else if (config.u("SynchronizeEvents")) {
				if(config.Y()) {
					return GetSynchronizeEvents().ToString();
				}
				SetSynchronizeEvents(config.d());
			}
			else if (config.u("TimeoutInMilliseconds")) {
				if(config.Y()) {
					return (TimeoutMultiplier == 1).ToString();
				}
				// A multiplier of 1 makes Timeout count milliseconds; 1000 treats it as seconds.
				TimeoutMultiplier = config.d() ? 1 : 1000;
			}
			else if (config.u("GuiAvailable")) {
				if(config.Y()) {
					return Qm().ToString();
				}
				XE(config.d());
			}
			else if (config.u("RecordToFile")) {
				if(config.Y()) {
					return GetRecordToFile();
				}
				SetRecordToFile(config.j());
			}
			else if (config.u("RecordToString")) {
				if(config.Y())
					return RecordBuffer == null ? "" : DataUtil.hx(RecordBuffer.Y());
				// Only a value matching "on" creates a fresh buffer. Any other value drops the
				// buffer and everything recorded in it.
				if(DataUtil.Jk(config.V(), "on"))
					RecordBuffer = new ByteBuffer();
				else
					RecordBuffer = null;
			}
			else if (config.u("UseCustomAWTEventQueue")) {
				if(config.Y()) {
					return GetUseCustomEventQueue().ToString();
				}
				SetUseCustomEventQueue(config.d());
			}
			else if (config.u("ThreadCulture")) {
				if(config.Y()) {
					return GetThreadCulture();
				}
				SetThreadCulture(config.j());
			}
			else if (config.u("ThreadUICulture")) {
				if(config.Y()) {
					return GetThreadUICulture();
				}
				SetThreadUICulture(config.j());
			}
			else if (config.u("UseDaemonThreads")) {
				if(config.Y()) {
					return UseDaemonThreads.ToString();
				}
				UseDaemonThreads = config.d();
			}
			else if (config.u("LogLevel")) {
				if(config.Y()) {
					return GetLogLevel().ToString();
				}
				SetLogLevel(config.x());
			}
			else {
				return base.XD(config);
			}
			return "";
		}

		public virtual void SetAbsoluteTimeout(bool value) {
			AbsoluteTimeout = value;
		}
		public virtual bool IsAbsoluteTimeout() {
			return AbsoluteTimeout;
		}
		public void SetRecordToFile(String value) {
			recordToFile = value;
		}
		public String GetRecordToFile() {
			return recordToFile;
		}
		/// <summary>
		/// The cap of 2147483 keeps Timeout * 1000 at 2147483000, which is below int.MaxValue. The
		/// pulse wakes waiting threads so they see the new value.
		/// </summary>
		public virtual void SetTimeout(int value) {
			lock(crr) {
				if(value > 2147483) value = 2147483;
				Timeout = value;
				SystemHelper.PulseAll(crr);
			}
		}
		public virtual int GetTimeout() {
			return Timeout;
		}
		public void SetPendingBytes(int value) {
			PendingBytes = value;
			MarkWriteStart();
			OnPendingBytesChanged(value);
		}

		protected internal virtual void OnPendingBytesChanged(int value) {
		}
		public int GetPendingBytes() {
			return PendingBytes;
		}
		public bool GetUseCustomEventQueue() {
			return useCustomEventQueue;
		}
		public void SetUseCustomEventQueue(bool value) {
			useCustomEventQueue = value;
		}

		internal virtual void ResetState() {
			lock(crr) {
				if(SynchronizeEvents) {
					CaptureMasterThread();
				}
				StartTimeout();
				cro = null;
			}
		}
		/// <summary>
		/// A TimeoutStartTicks of zero means no timeout is running; WaitRemaining then waits a
		/// default of 100.
		/// </summary>
		internal virtual void StartTimeout() {
			MarkWriteStart();
			TimeoutStartTicks = Timeout == 0 ? 0L : BufferUtil.IQ();
		}
		internal virtual void MarkWriteStart() {
			LastWriteTicks = PendingBytes == 0 ? 0L : BufferUtil.IQ();
		}
		public virtual void Interrupt() {
			SignalInterrupted();
		}
		/// <summary>
		/// Passes an "Interrupted." (301) exception to j and pulses crr, so a thread blocked in
		/// WaitForTimeout wakes up early.
		/// </summary>
		internal virtual void SignalInterrupted() {
			lock(crr) {
				j(new BleException(301, "Interrupted."));
				SystemHelper.PulseAll(crr);
			}
		}

		/// <summary>
		/// Builds the assembly-qualified name of System.Web.HttpContext for the running runtime's
		/// major and minor version. It reads the static Current property by reflection and returns
		/// null if the type or property is absent.
		/// </summary>
		private Object GetHttpContext() {
			System.Version s = System.Environment.Version;
			String type = "System.Web.HttpContext, System.Web, Version=" +
				s.Major.ToString() + "." + s.Minor.ToString() + ".0.0, " +
				"Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a";
			Type t = Type.GetType(type);
			if(t != null) {
				System.Reflection.PropertyInfo prop = t.GetProperty("Current");
				if(prop != null) {
					return prop.GetValue(null, null);
				}
			}
			return null;
		}

		/// <summary>
		/// The static flag is set before the lookup, so the lookup runs at most once per process
		/// for all instances. A lookup that throws leaves null cached.
		/// </summary>
		private Object GetCachedHttpContext() {
			try {
				if(!httpContextChecked) {
					httpContextChecked = true;
					httpContext = GetHttpContext();
				}
				return httpContext;
			}
			catch {
			}
			return null;
		}

		#pragma warning disable 109

		public override void XU(bool disposing) {
			#pragma warning restore 109
			// When disposing, pending waits are interrupted unless crq is set.
			if(disposing && !crq) {
				SignalInterrupted();
			}
		}

		#pragma warning disable 109

		/// <summary>
		/// A true value becomes false whenever an HTTP context is found.
		/// </summary>
		public override void XE(bool value) {
			#pragma warning restore 109
			lock(crr) {
				guiAvailable = value;
				if(value) {
					guiAvailable = GetCachedHttpContext() == null;
				}
			}
		}
		#pragma warning disable 109
		public override bool Qm() {
			#pragma warning restore 109
			return guiAvailable;
		}

		/// <summary>
		/// Restarts the timeout window unless it is absolute or no timeout is running.
		/// </summary>
		public virtual void RefreshTimeout(int bytes) {
			MarkWriteStart();
			if(!AbsoluteTimeout && TimeoutStartTicks != 0L) {
				StartTimeout();
			}
		}

		public virtual void WaitShort() {
			WaitForTimeout(50);
		}
		public virtual void WaitRemaining() {
			// Remaining time is the start plus Timeout * TimeoutMultiplier minus BufferUtil.IQ().
			// For example, Timeout 5 with a multiplier of 1000 gives 5000; after IQ has moved 6000
			// past the start the result is -1000, and WaitForTimeout throws 201.
			int timeout = TimeoutStartTicks == 0L ? 100 : (int)(TimeoutStartTicks + Timeout * TimeoutMultiplier - BufferUtil.IQ());
			WaitForTimeout(timeout);
		}
		/// <summary>
		/// A negative wait means the timeout has expired. Positive waits sleep on crr for at most
		/// 20 per call, so a pulse from SetTimeout or an interrupt ends the wait early. FN runs
		/// before and after the sleep.
		/// </summary>
		internal virtual void WaitForTimeout(int milliseconds) {
			lock(crr) {
				if(milliseconds < 0) {
					throw new BleException(201, "Timeout.");
				}
				FN();
				if(guiAvailable) {
					if(GuiHelper.IQ()) {
						GuiHelper.IW();
					}
				}
				if(milliseconds > 0) {
					SystemHelper.WaitMonitor(crr, milliseconds > 20 ? 20 : milliseconds);
				}
				FN();
			}
		}

		/// <summary>
		/// Any open file is closed first. An IOException while opening becomes 303.
		/// </summary>
		internal void OpenRecordFile() {
			CloseRecordFile();
			if(recordToFile.Length > 0) {
				try {
					recordFile = new RecordingFile(recordToFile, true, System.IO.FileShare.ReadWrite);
				}
				catch (System.IO.IOException) {
					throw new BleException(303, "Error opening file specified by RecordToFile.");
				}
			}
			if(RecordBuffer != null) {
				RecordBuffer.S();
			}
		}
		/// <summary>
		/// Errors while closing are ignored, and the field is cleared in finally so that a failed
		/// close still detaches the file.
		/// </summary>
		internal void CloseRecordFile() {
			if(recordFile != null) {
				try {
					recordFile.QR();
				}
				catch (System.IO.IOException) {
				}
				finally {
					recordFile = null;
				}
			}
		}

		/// <summary>
		/// Writes to every sink that is active; a file write error becomes 304.
		/// </summary>
		internal void WriteRecordedData(byte[] data) {
			if(recordFile != null) {
				try {
					recordFile.QU(data);
				}
				catch (System.IO.IOException) {
					throw new BleException(304, "Error writing recorded data to file.");
				}
			}
			if(RecordBuffer != null) {
				RecordBuffer.z(data);
			}
		}

		/// <summary>
		/// Kind 0 writes an "expect -exact" line and kind 1 writes a "send" line; other kinds write
		/// nothing. A sub-range is copied out first. Data that does not pass the CRLF test is sent
		/// with -binary.
		/// </summary>
		internal void RecordCommand(int kind, byte[] data, int offset, int length) {
			if((recordFile != null || RecordBuffer != null) && length > 0) {
				if(offset != 0 || length != data.Length)
					data = DataUtil.u(data, offset, length);

				bool binary = !HasCrLfLineEndings(data);
				switch(kind) {
				case 0:
					WriteRecordedData(DataUtil.hm("\r\nexpect -exact \""));
					EncodeRecordedBytes(data, binary);
					WriteRecordedData(DataUtil.hm("\"\r\n"));
					break;
				case 1:
					WriteRecordedData(binary ? DataUtil.hm("\r\nsend -binary \"") : DataUtil.hm("\r\nsend -nonewline \""));
					EncodeRecordedBytes(data, binary);
					WriteRecordedData(DataUtil.hm("\"\r\n"));
					break;
				}
			}
		}
		/// <summary>
		/// Bytes below space or above 'z' become a backslash and three octal digits. For example,
		/// 200 gives 3, 1 and 0, so "\310", and a tab gives "\011". In text mode CR and LF pass
		/// through raw. The listed special characters get a backslash in front.
		/// </summary>
		internal void EncodeRecordedBytes(byte[] data, bool binary) {
			byte[] single = new byte[1];
			int index = 0;
			while(index < data.Length) {
				char ch = (char)data[index];
				if(ch < ' ' || ch > 'z') {
					if(!binary && (ch == '\r' || ch == '\n')) {
						single[0] = data[index];
						WriteRecordedData(single);
					}
					else {
						int code =  data[index];
						String escaped = "\\" + ((code >> 6) & 7) + ((code >> 3 ) & 7) + (code & 7);
						WriteRecordedData(DataUtil.hm(escaped));
					}
				}
				else {
					switch(ch) {
					case '\\':
					case '$':
					case '"':
					case '{':
					case '}':
					case '[':
					case ']':
						WriteRecordedData(DataUtil.hm("\\"));
						break;
					}
					single[0] = data[index];
					WriteRecordedData(single);
				}
				index++;
			}
		}
		/// <summary>
		/// Returns true only if every CR is followed directly by LF and there is no bare LF. For
		/// example, "a\r\nb" and "abc" give true, while "a\nb" and a final lone CR give false.
		/// </summary>
		bool HasCrLfLineEndings(byte[] data) {
			int index = 0;
			while(index < data.Length) {
				if(data[index] == 13) {
					if(index + 1 < data.Length && data[index + 1] == 10) {
						index++;
					}
					else {
						return false;
					}
				}
				else if(data[index] == 10) {
					return false;
				}
				index++;
			}
			return true;
		}
	}
}
