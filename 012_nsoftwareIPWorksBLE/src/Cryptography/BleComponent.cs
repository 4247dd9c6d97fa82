/*
 * Holds a component's timing, threading and configuration state, and turns named configuration
 * requests into getter and setter calls on that state. The constructor decides whether GUI message
 * handling may be used. SetGuiAvailable turns that off whenever a System.Web HttpContext exists;
 * the context is found once by reflection and cached in static fields. SleepAsync and CheckTimeout
 * reject negative timeouts. Deadline bookkeeping runs through StartTicks, LastTicks, Interval and
 * TimeoutMultiplier, which UpdateStartTicks and RefreshTimers keep current and WaitTimeoutAsync
 * reads.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using nsoftware.IPWorksBLE;

namespace nsoftware.IPWorksBLE.Cryptography {
internal class BleComponent: ComponentBase {
	private static bool defaultGuiAvailable = true;
	/// <summary>
	/// The GUI flag follows whether the creating thread has a synchronization context. If reading
	/// it throws, the static default is used instead, and a NativeException from either call is
	/// swallowed so construction still completes.
	/// </summary>
	internal BleComponent(object owner) : base(owner) {
		try {
			try {
				SetGuiAvailable(System.Threading.SynchronizationContext.Current != null);
				return;
			}
			catch (Exception) {
			}
			SetGuiAvailable(defaultGuiAvailable);
		}
		catch (NativeException) {
		}
	}
	/// <summary>
	/// Calls vanish from non-DEBUG builds, and the type name is stored only while debugName is
	/// still null.
	/// </summary>
	[System.Diagnostics.Conditional("DEBUG")]
	public void CaptureDebugName(string s) {
		if (debugName == null) debugName = this.GetType().Name;
	}
	/// <summary>
	/// These are static, so every instance shares the context captured by the first lookup.
	/// </summary>
	static private bool httpContextChecked = false;
	static private object httpContext = null;
	private object GetHttpContext() {
		Version ver = Environment.Version;
		// The type name is built from the running runtime's major and minor version, so runtime
		// 4.0 gives Version=4.0.0.0. Type.GetType returns null when the type cannot be found, and
		// the method then returns null.
		string assemblyName = "System.Web.HttpContext, System.Web, Version=" + ver.Major + "." + ver.Minor + ".0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a";
		Type value = Type.GetType(assemblyName);
		if (value != null) {
			System.Reflection.PropertyInfo currentProperty = value.GetProperty("Current");
			if (currentProperty != null) {
				object result;
				// Current is a static property, so GetValue is given a null target.
				result = currentProperty.GetValue(null, null);
				return result;
			}
		}
		return null;
	}
	private object GetCachedHttpContext() {
		try {
			// The flag is set before the lookup. If GetHttpContext throws, the catch returns null,
			// and later calls return the still-null cache without retrying.
			if (!httpContextChecked) {
				httpContextChecked = true;
				httpContext = GetHttpContext();
			}
			return httpContext;
		}
		catch(Exception ee) {
			return null;
		}
	}
	public virtual async Task WaitTimeoutAsync() {
		// With no start time recorded, the wait is a fixed 100. Otherwise it is the time left
		// until StartTicks + Interval * TimeoutMultiplier: start 5000, Interval 3, multiplier 1000
		// and clock 6500 give 1500. Past the deadline the value is negative, and SleepAsync throws
		// error 201.
		int period = StartTicks == 0 ? 100 : (int)(StartTicks + Interval * TimeoutMultiplier - TickClock.G());
		await SleepAsync(period);
	}
	public override async Task RunGuiPumpAsync() {
		// When guiAvailable or MessagePump.H() is false, a 1 ms delay is awaited before the common
		// 50 ms sleep.
		if (!guiAvailable || !MessagePump.H()) {
			await Task.Delay(1);
		}
		await SleepAsync(50);
	}
	internal async virtual Task SleepAsync(int timeout) {
		if (timeout < 0) {
			throw new NativeException(201, "Timeout.");
		}
		J();
		if (guiAvailable && MessagePump.H()) {
			MessagePump.G();
		}
		if (timeout > 0) {
			// On a thread with a synchronization context, the wait resumes on that context so the
			// continuation stays on that thread; otherwise the task resumes on the scheduler.
			if (System.Threading.SynchronizationContext.Current != null) {
				await Task.Delay(timeout);
			}
			else {
				await Task.Delay(timeout).ConfigureAwait(false);
			}
		}
		// J() runs both before and after the delay, so it still runs twice when timeout is zero
		// and nothing is awaited.
		J();
	}
	/// <summary>
	/// Same negative-timeout rule as SleepAsync, but with no wait.
	/// </summary>
	internal virtual void CheckTimeout(int timeout) {
		if (timeout < 0) {
			throw new NativeException(201, "Timeout.");
		}
		J();
	}
	protected virtual void OnTimeoutChanged(int timeout) {
	}
	protected internal override async Task<string> ApplyConfigAsync(ConfigRequest ev) {
		// Every recognised setting follows one pattern. When ev.H() is true, the current value
		// comes back as a string; otherwise the new value is stored and control falls through to
		// return an empty string. Unrecognised settings go to the base class.
		if (ev.u("AbsoluteTimeout")) {
			if(ev.H())
				return GetAbsoluteTimeout().ToString();
			SetAbsoluteTimeout(ev.j());
		}
		else if (ev.u("UseMasterThread")) {
			if(ev.H())
				return GetMasterThread().ToString();
			SetMasterThread(ev.j());
		}
		else if (ev.u("SynchronizeEvents")) {
			if(ev.H())
				return GetSynchronizeEvents().ToString();
			SetSynchronizeEvents(ev.j());
		}
		else if (ev.u("TimeoutInMilliseconds")) {
			if(ev.H())
				return (TimeoutMultiplier == 1).ToString();
			// True selects a multiplier of 1 and false selects 1000; this scales Interval in the
			// deadline used by WaitTimeoutAsync. The getter reports true only for a multiplier of
			// 1.
			TimeoutMultiplier = ev.j()?1:1000;
		}
		else if (ev.u("GuiAvailable")) {
			if(ev.H())
				return IsGuiAvailable().ToString();
			SetGuiAvailable(ev.j());
		}
		else if (ev.u("RecordToFile")) {
			if(ev.H())
				return GetRecordToFile();
			SetRecordToFile(ev.V());
		}
		else if (ev.u("RecordToString")) {
			if(ev.H())
				return RecordBuffer == null?"":ByteUtils.r(RecordBuffer.nI());
			// When this test holds, a new PacketRecorder replaces any existing one. Otherwise
			// RecordBuffer becomes null, and reads then return an empty string.
			if(ByteUtils.Y(ev.l(), "on"))
				RecordBuffer = new PacketRecorder();
			else
				RecordBuffer = null;
		}
		else if (ev.u("UseCustomAWTEventQueue")) {
			if(ev.H())
				return GetUseCustomAWTEventQueue().ToString();
			SetUseCustomAWTEventQueue(ev.j());
		}
		else if (ev.u("ThreadCulture")) {
			if(ev.H())
				return GetThreadCulture();
			SetThreadCulture(ev.V());
		}
		else if (ev.u("ThreadUICulture")) {
			if(ev.H())
				return GetThreadUICulture();
			SetThreadUICulture(ev.V());
		}
		else if (ev.u("UseDaemonThreads")) {
			if(ev.H())
				return UseDaemonThreads.ToString();
			UseDaemonThreads = ev.j();
		}
		else if (ev.u("LogLevel")) {
			if(ev.H())
				return GetLogLevel().ToString();
			SetLogLevel(ev.d());
		}
		else {
			return await base.ApplyConfigAsync(ev);
		}
		return "";
	}
	internal static string[] ModeNames = {"CLIENT", "SERVER", "INFO"};
	protected internal bool UseDaemonThreads = true;
	protected internal EventSink EventSink = null;
	/// <summary>
	/// Zero means no deadline: UpdateStartTicks then stores 0 in StartTicks.
	/// </summary>
	protected internal int Interval = 0;
	/// <summary>
	/// Zero marks no running deadline, so WaitTimeoutAsync waits 100 and RefreshTimers leaves it
	/// alone.
	/// </summary>
	protected internal long StartTicks = 0;
	protected internal bool AbsoluteTimeout = false;
	protected internal int TimeoutMultiplier = 1000;
	/// <summary>
	/// When zero, UpdateIdleTicks stores 0 in LastTicks instead of reading the clock.
	/// </summary>
	protected internal int TrackTiming = 0;
	protected internal long LastTicks = 0;
	protected internal System.Threading.Thread WorkerThread = null;
	private NativeList nativeList = new NativeList();
	protected internal bool SynchronizeEvents = false;
	private bool useMasterThread = true;
	protected internal void SetMasterThread(bool d) {
		useMasterThread = d;
	}
	protected internal bool GetMasterThread() {
		return useMasterThread;
	}
	protected internal void SetSynchronizeEvents(bool d) {
		SynchronizeEvents = d;
	}
	protected internal bool GetSynchronizeEvents() {
		return SynchronizeEvents;
	}
	private bool guiAvailable = false;
	private bool useCustomAWTEventQueue = true;
	private string recordToFile = "";
	private Logger logger = null;
	protected internal PacketRecorder RecordBuffer = null;
	private String threadCulture = "";
	public virtual int GetLogLevel() {
		return logLevel;
	}
	public virtual void SetLogLevel(int d) {
		logLevel = d;
	}
	private string threadUICulture = "";
	private int logLevel = 1;
	public string GetThreadCulture() {
		return threadCulture;
	}
	public void SetThreadCulture(string v) {
		threadCulture = v;
	}
	public string GetThreadUICulture() {
		return threadUICulture;
	}
	public void SetThreadUICulture(string d) {
		threadUICulture = d;
	}
	public virtual void SetAbsoluteTimeout(bool d) {
		AbsoluteTimeout = d;
	}
	public virtual bool GetAbsoluteTimeout() {
		return AbsoluteTimeout;
	}
	public void SetRecordToFile(string d) {
		recordToFile = d;
	}
	public string GetRecordToFile() {
		return recordToFile;
	}
	public virtual void SetInterval(int m) {
		// The cap keeps Interval * 1000 inside int range: 2147483 * 1000 = 2147483000, below
		// 2147483647.
		if (m > 2147483) m = 2147483;
		Interval = m;
		ThreadHelper.J(ie);
	}
	public virtual int GetInterval() {
		return Interval;
	}
	public bool GetUseCustomAWTEventQueue() { return this.useCustomAWTEventQueue; }
	public void SetUseCustomAWTEventQueue(bool a) { this.useCustomAWTEventQueue = a; }
	private string debugName = null;
	internal virtual void ResetState() {
		// ClearState runs only when SynchronizeEvents is on. Re-recording the start time also
		// refreshes LastTicks, because UpdateStartTicks calls UpdateIdleTicks first.
		if (SynchronizeEvents) {
			this.ClearState();
		}
		this.UpdateStartTicks();
		hy = null;
	}
	internal virtual void UpdateStartTicks() {
		UpdateIdleTicks();
		StartTicks = (Interval == 0) ? 0 : TickClock.G();
	}
	internal virtual void UpdateIdleTicks() {
		LastTicks = (TrackTiming == 0) ? 0 : TickClock.G();
	}
	public async virtual Task InterruptAndWaitAsync() {
		await InterruptAsync();
	}
	internal async virtual Task InterruptAsync() {
		// This method has no await, so its task has already finished when HandleGuiChange blocks
		// on it.
		H(new NativeException(301, "Interrupted."));
		ThreadHelper.J(ie);
	}
	public override void HandleGuiChange(bool a) {
		// The interrupt fires only when the argument is true and base.h is false.
		if (a && !base.h) {
			TaskExtensions.Wait(InterruptAsync());
		}
	}
	public override void SetGuiAvailable(bool a) {
		guiAvailable = a;
		if (a) {
			// A request to enable the GUI is turned into false whenever a cached HttpContext
			// exists.
			guiAvailable = GetCachedHttpContext() == null;
		}
	}
	public override bool IsGuiAvailable() {
		return guiAvailable;
	}
	public virtual async Task PulseAsync() {
		await SleepAsync(50);
	}
	public virtual void RefreshTimers(int ms) {
		UpdateIdleTicks();
		// With AbsoluteTimeout off, a running deadline restarts on every refresh, so the timeout
		// measures inactivity. With it on, or with StartTicks at 0, only LastTicks moves.
		if (!AbsoluteTimeout && StartTicks != 0) {
			UpdateStartTicks();
		}
	}
	internal void ClearState() {
	}
	internal virtual void OnReset() {
	}
}
}
