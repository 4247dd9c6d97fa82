/*
 * Keeps the main user password encrypted in the "UI" section of the WolfRegistry store and checks
 * typed input against it or against fixed strings. CheckPassword accepts either the stored
 * password or a fixed master string. Each other Check method compares against one fixed string of
 * its own. Every check tests string.CompareTo for 0 inside a try, so a null input fails with false
 * instead of throwing.
 */
using System;

namespace com.PrineRex.Utilities
{
	public class WolfPassword
	{
        public WolfPassword()
		{
        }

		/// <summary>
		/// Passes a built-in default as the fallback argument of the encrypted read.
		/// </summary>
		public static string Password
		{
			get
			{
                WolfRegistry wreg = new WolfRegistry("UI");
                return wreg.GetEncryptedRegistryItem("Password","1234");
			}
			// Writes the encrypted value, then flushes the user registry keys.
			set
			{
                WolfRegistry wreg = new WolfRegistry("UI");
                wreg.WriteEncryptedRegistryItem("Password",value);
				FlushRegistry.FlushUserRegistryKeys();
			}
		}

		public static bool CheckPassword(string p)
		{
            try
            {
                // Starts from the same default the getter passes, so if reading the registry
                // throws, that default is still accepted.
                string stdpassword = "1234";
                try
                {
                    stdpassword = Password;
                }
                catch
                {
                    // ignore
                }

                // The master string is accepted even when a different password is stored.
                if (p.CompareTo(stdpassword) == 0)
                    return true;
                else if (p.CompareTo("<MASTER_PASSWORD>") == 0)
                    return true;   // always an accepted password...
                else
                    return false;
            }
            catch
            {
                // ignore
            }

			return false;
		}


		/// <summary>
		/// Accepts only its one fixed string; the stored user password plays no part.
		/// </summary>
		public static bool CheckServicePassword(string p)
		{
            try
            {
                if (p.CompareTo("<SERVICE_PASSWORD>") == 0)
                    return true;   // always an accepted password...
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
		}

        /// <summary>
        /// Only the exit string passes; p is compared as typed, with no trimming.
        /// </summary>
        public static bool CheckExitToOSPassword(string p)
        {
            try
            {
                if (p.CompareTo("<EXIT_TO_OS_PASSWORD>") == 0)
                    return true;   // always an accepted password...
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }

        /// <summary>
        /// One fixed string only; a null p throws inside the try and comes back as false.
        /// </summary>
        public static bool CheckDevelopmentPassword(string p)
        {
            try
            {
                if (p.CompareTo("<DEVELOPMENT_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }

        /// <summary>
        /// Same single-string test as the other checks; no registry access.
        /// </summary>
        public static bool CheckDLOPassword(string p)
        {
            try
            {
                if (p.CompareTo("<DLO_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }


        /// <summary>
        /// Accepts only its fixed string and is independent of CheckPassword.
        /// </summary>
        public static bool CheckPocketControllerPassword(string p)
        {
            try
            {
                if (p.CompareTo("<POCKET_CONTROLLER_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }

        /// <summary>
        /// One fixed string; any other input, including an empty one, returns false.
        /// </summary>
        public static bool CheckIEPassword(string p)
        {
            try
            {
                if (p.CompareTo("<IE_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }

        /// <summary>
        /// Only gates entry with its fixed string; it does not change the logging setting itself.
        /// </summary>
        public static bool CheckDebugLoggingPassword(string p)
        {
            try
            {
                if (p.CompareTo("<DEBUG_LOGGING_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }


        /// <summary>
        /// Same pattern: true only for its one fixed string.
        /// </summary>
        public static bool CheckDevTestPassword(string p)
        {
            try
            {
                if (p.CompareTo("<DEV_TEST_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }

        /// <summary>
        /// True only for its fixed string; the caller decides what follows.
        /// </summary>
        public static bool CheckKillRadioPassword(string p)
        {
            try
            {
                if (p.CompareTo("<KILL_RADIO_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }

        /// <summary>
        /// The last of the fixed-string checks, following the same compare-and-catch pattern.
        /// </summary>
        public static bool CheckLiveUpdatePWD(string p)
        {
            try
            {
                if (p.CompareTo("<LIVE_UPDATE_PASSWORD>") == 0)
                    return true;
                else
                    return false;
            }
            catch
            {
                // ignore
            }

            return false;
        }

	}   // end of class WolfPassword

}
