/*
 * Holds process-wide capability flags that start permissive and are narrowed per hardware platform
 * by InitFromDeviceType. For the BE and ZephyrIII platforms it also writes matching registry and
 * settings values through SetForBE or SetForZephyrIII. The flags are plain static fields, so
 * InitFromDeviceType should run before anything reads them. A second call only clears or sets more
 * flags and never restores the defaults.
 */
using com.PrineRex.Utilities;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// provides methods for checking capabilities for certain platforms
	/// </summary>
	public class PlatformCapabilities
	{
		/// <summary>
		/// Every flag defaults to true except BarometricAllowed; platforms not named in
		/// InitFromDeviceType keep these defaults.
		/// </summary>
		public static bool VOCCompoundsAllowed = true;
		public static bool CameraAllowed = true;
		public static bool VideoAllowed = true;
		public static bool RadioAllowed = true;
		public static bool AudioAllowed = true;
		public static bool WolfSafeAllowed = true;
		public static bool InspectorLightAllowed = true;
		public static bool WelcomeTipsAllowed = true;
		public static bool SensorTipsAllowed = true;
		public static bool AlarmsAllowed = true;
		public static bool FieldFormAllowed = true;
		public static bool ExternalProbesAllowed = true;
		public static bool AutoLogAllowed = true;
		public static bool LogOptionsAllowed = true;
		public static bool BarometricAllowed = false;

		public static bool InitFromDeviceType(Platform platform)
		{
			if (platform == Platform.AdvancedSense_PRO)
			{
				// Video on the PRO platform depends on the Hardware key's VideoSupported entry,
				// which counts as false when absent.
				WolfRegistry reg = new WolfRegistry("Hardware");
				VideoAllowed = reg.GetRegistryBool("VideoSupported", false);
			}

			// These two platforms lose camera and video only; all other flags stay as they were.
			if ( (platform == Platform.AdvancedSense_STND) || (platform == Platform.WolfPackI))
			{
				CameraAllowed = false;
				VideoAllowed = false;
			}

			if (platform ==  Platform.AdvancedSense_BE)
			{
				WolfSafeAllowed = false;
				CameraAllowed = false;
				VideoAllowed = false;
				RadioAllowed = false;
				InspectorLightAllowed = false;
				SensorTipsAllowed = false;
				ExternalProbesAllowed = false;  

				AlarmsAllowed = false;
				FieldFormAllowed = false;
				AutoLogAllowed = false;
				LogOptionsAllowed = false;
				BarometricAllowed = true;
				VOCCompoundsAllowed = false;

				// The flags are set first, then SetForBE persists the restrictions so components
				// reading the registry and settings see them too.
				SetForBE();
			}

			// Same restrictions as BE, except sensor tips stay on and welcome tips are turned off.
			if (platform == Platform.ZephyrIII)
			{
				WolfSafeAllowed = false;
				CameraAllowed = false;
				VideoAllowed = false;
				RadioAllowed = false;
				InspectorLightAllowed = false;
				SensorTipsAllowed = true;
				ExternalProbesAllowed = false;  
				
				AlarmsAllowed = false;
				FieldFormAllowed = false;
				AutoLogAllowed = false;
				LogOptionsAllowed = false;
				BarometricAllowed = true;
				VOCCompoundsAllowed = false;
				WelcomeTipsAllowed = false;

				SetForZephyrIII();
			}

			return false;
		}

		/// <summary>
		/// True only for AdvancedSense_PRO and WolfPackII, read from the shared current-platform
		/// value rather than from the flags set by InitFromDeviceType.
		/// </summary>
		public static bool IsProEdition()
		{
			if (GarreLioPlatform.Platform == Platform.AdvancedSense_PRO)
			{
				return true;
			}

			if (GarreLioPlatform.Platform == Platform.WolfPackII)
			{
				return true;
			}

			return false;
		}

		protected static void SetForBE()
		{
			// Block Video & Camera
			WolfRegistry reg = new WolfRegistry("Hardware");
			reg.WriteRegistryItem("wificardinstalled", false);

			// Block Radio
			WolfRegistry prinerexlive = new WolfRegistry("PrineRexLive");
			prinerexlive.WriteRegistryItem("systemenabled", false);
			prinerexlive.WriteRegistryItem("gwlsystemenabled", false);
			prinerexlive.WriteRegistryItem("Enabled", false);

			// Set probe scan options to just search internal temp/rh
			WolfSettings settings = new WolfSettings();
			settings.ProbeSettings.SearchExternalProbes = 0;
			settings.ProbeSettings.SearchHCHOProbes = 0;
			// Logging is also forced to average-trend mode with AverageSnapShot_Secs of 0.
			settings.LoggerSettings.LogAverageTrend = true;
			settings.LoggerSettings.AverageSnapShot_Secs = 0;

			WolfRegistry regui = new WolfRegistry("UI");

			// BESetup marks the first run. Only then is barometric compensation switched off, so a
			// later user choice survives repeat calls.
			if (regui.GetRegistryBool("BESetup", false) == false)
			{
				regui.WriteRegistryItem("BESetup", true);
				settings.ProbeSettings.BarometricCompensationEnabled = false;
			}

			// Clears the sensor tips folder and calls GetTempFolder for SensorTipsLarger. Any
			// exception here is swallowed so the registry flush below still runs.
			try
			{
				WolfPaths path = new WolfPaths();
				FileRelated.DestroyAll(path.SensorTipsFolder, true);
				DirectoryRelated.GetTempFolder(true, "SensorTipsLarger");
			}
			catch
			{
			}

			FlushRegistry.FlushUserRegistryKeys();

		}

		protected static void SetForZephyrIII()
		{
			// Block Video & Camera
			WolfRegistry reg = new WolfRegistry("Hardware");
			reg.WriteRegistryItem("wificardinstalled", false);

			// Block Radio
			WolfRegistry prinerexlive = new WolfRegistry("PrineRexLive");
			prinerexlive.WriteRegistryItem("systemenabled", false);
			prinerexlive.WriteRegistryItem("gwlsystemenabled", false);
			prinerexlive.WriteRegistryItem("Enabled", false);

			// SET BACKGROUND
			WolfRegistry themes = new WolfRegistry("Themes");
			// Points the live background at a fixed theme bitmap.
			themes.WriteRegistryItem("livebackground", @"\Application Data\PrineRex\GarreLio Application Files\Themes\Reverse_837b8c_Dark.bmp");
			themes.WriteRegistryItem("alignment", 1);

			WolfRegistry probesearch = new WolfRegistry("Probe");
			// Of the probe scan switches, only AV101 and ASRH2 are enabled; both DS scans and the
			// rest are turned off.
			probesearch.WriteRegistryItem("SCAN_DS1", false);
			probesearch.WriteRegistryItem("SCAN_DS2", false);

			probesearch.WriteRegistryItem("SCAN_AV101", true);
			probesearch.WriteRegistryItem("SCAN_FM801", false);
			probesearch.WriteRegistryItem("SCAN_PC3016", false);
			probesearch.WriteRegistryItem("SCAN_BLE", false);
			probesearch.WriteRegistryItem("SCAN_PC4000", false);
			probesearch.WriteRegistryItem("SCAN_ASRH2", true);


			// Set probe scan options to just search internal temp/rh
			WolfSettings settings = new WolfSettings();
			settings.ProbeSettings.SearchExternalProbes = 0;
			settings.ProbeSettings.SearchHCHOProbes = 0;
			settings.LoggerSettings.LogAverageTrend = true;
			settings.LoggerSettings.AverageSnapShot_Secs = 0;

			WolfRegistry regui = new WolfRegistry("UI");

			// ZephyrIIISetup is only recorded here; unlike the BE path, nothing else depends on
			// it.
			if (regui.GetRegistryBool("ZephyrIIISetup", false) == false)
			{
				regui.WriteRegistryItem("ZephyrIIISetup", true);
			}

			FlushRegistry.FlushUserRegistryKeys();

		}
	}
}
