/*
 * Gathers thin static wrappers over framework calls: array copy, monitor wait and pulse, DNS
 * lookups, dictionary access under a lock, socket peer-address text and port, and reader creation.
 * Depending on the method, a DNS failure either becomes a BleException or collapses to a single
 * empty string.
 */
using System;
using System.Collections;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Text;
using System.IO;


namespace nsoftware.IPWorksBLE.Cryptography {
	internal sealed class SystemHelper {
        public static void CopyBytes(byte[] source, int sourceIndex, byte[] destination, int destinationIndex, int length) {
            Array.Copy(source, sourceIndex, destination, destinationIndex, length);
        }
		public static Thread CurrentThread()	{
			return Thread.CurrentThread;
		}
		public static void PulseAll(object monitor)	{
			Monitor.PulseAll(monitor);
		}
		/// <summary>
		/// The caller must already hold the lock on monitor; Wait releases it while waiting and
		/// takes it back before returning.
		/// </summary>
		public static void WaitMonitor(object monitor, int timeout) {
            Monitor.Wait(monitor, timeout);
        }
		//resolve
		public static string GetHostName() {
			return Dns.GetHostName();
		}
		public static bool IsIPv6(IPAddress address)	{
			return (address.AddressFamily == AddressFamily.InterNetworkV6);
		}
		public static IPAddress ResolveAddress(string host, bool ipv6) {
			IPAddress[] addresses = null;
			try {
				addresses = Dns.GetHostAddresses(host);
			} catch( Exception ex) {
				// Wrapping with the single-argument constructor keeps a SocketException's error
				// code from the lookup.
				throw new BleException(ex);
			}
			// Returns the first address of the requested family, in the order DNS gave them. With
			// ipv6 false, any address that is not IPv6 qualifies.
			for( int i = 0; i < addresses.Length; i++ ) {
				if( ipv6 && IsIPv6(addresses[i]) )	{
					return (addresses[i]);
				}
                if (!ipv6 && !IsIPv6(addresses[i])) {
					return (addresses[i]);
				}
			}
			// This is reached when no address of the requested family exists, including when the
			// result is empty.
			throw new BleException(0, "Could not detect an IPv" + (ipv6 ? "6" : "4") + " address for hostname \"" + host + "\".");
		}
		public static string ResolveAddressText(string host, bool ipv6) {
			return ResolveAddress(host, ipv6).ToString();
		}
		public static string[] ResolveAllAddresses(string host) {
			// Starting with one empty string means that an empty lookup and any failure both
			// return {""}, never null or an empty array.
			string[] result = new string[]{""};
			
			try {
				IPAddress[] addresses = null;
				addresses = Dns.GetHostAddresses(host);
				if(addresses.Length!=0)			
					result = new string[addresses.Length];
				for( int i = 0; i < addresses.Length; i++ )
				{
					result[i] = addresses[i].ToString();
				}
			} catch( Exception ) {
				result = new string[]{""};
			}
			return result;
		}
		// Hashtable convenience functions
        public static object SyncGet(IDictionary dictionary, object key) {
            // Each wrapper locks the dictionary's SyncRoot, so callers sharing the dictionary
            // serialize single reads, writes and lookups.
            lock (dictionary.SyncRoot) {
                return dictionary[key];
            }
        }
        public static void SyncSet(IDictionary dictionary, object key, object value) {
            lock (dictionary.SyncRoot) {
                dictionary[key] = value;
            }
        }
        public static bool SyncContains(IDictionary dictionary, object key) {
            lock (dictionary.SyncRoot) {
                return dictionary.Contains(key);
            }
        }
        public static IEnumerator GetKeysEnumerator(IDictionary dictionary) {
            if (dictionary is Hashtable) {
                // A Hashtable is cloned first, so enumerating the keys is unaffected by later
                // writes to the original; other dictionaries are enumerated directly.
                dictionary = (IDictionary)((Hashtable)dictionary).Clone();
			}
            return GetCollectionEnumerator(dictionary.Keys);
        }
		public static IEnumerator GetCollectionEnumerator(ICollection collection) {
			return collection.GetEnumerator();
		}
        public static int CountOf(IDictionary dictionary) {
			return dictionary.Count;
		}
		// Socket convenience functions
		public static string SocketAddressText(Socket socket) {
			if (socket == null) return "";
			// Both the text and the port come from the peer address, not the local one.
			BluetoothAddress ad=SocketInternals.GetPeerAddress(socket);
            return ad.ToString();
		}
		public static int GetSocketPort(Socket socket) {
            if (socket == null) return 0;
            BluetoothAddress ad = SocketInternals.GetPeerAddress(socket);
            return (int)ad.port;
        }
        public static bool IsValidAddress(string address) {
            try {
                return new AddressParser(address).S();
            } catch (Exception) {
                return false;
            }
        }
        public static TextReader OpenReader(IDataStream stream, string encoding) {
            try {
                // If the encoding name is unknown, or creating the reader fails for any other
                // reason, the reader is rebuilt with StreamReader's default UTF-8 encoding.
                return new StreamReader((Stream)stream, Encoding.GetEncoding(encoding));
            } catch (Exception) {
                return new StreamReader((Stream)stream);
            }
        }
    }
}
