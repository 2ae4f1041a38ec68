/*
 * Wraps a native library opened on a drive letter. The constructor calls worm_init to get a
 * context handle, and every instance method passes that handle to one native entry point, until
 * Dispose or the finalizer releases it once through worm_cleanup. Most operations come in two
 * forms: one throws when the native status is non-zero, the other returns that status or throws
 * WormException. Retry-reporting calls hand native code a small unmanaged int and read it back
 * only on failure. Transaction calls let a WormTransactionResponse own the memory that native code
 * fills.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Collections.Generic;

namespace Lib
{
	public class WormAccess : IDisposable
	{
		/// <summary>
		/// Cdecl so the native export routine can call it directly. Each call delivers a chunk
		/// pointer and its length. The wrappers below always pass IntPtr.Zero as callbackData, so
		/// any state the callback needs must be captured by the delegate itself.
		/// </summary>
		[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
		public delegate int WormExportTarCallback(IntPtr chunk, uint chunkLength, IntPtr callbackData);

		/// <summary>
		/// These numbers are passed unchanged to the native login, change and unblock functions, so
		/// they must keep matching the native numbering.
		/// </summary>
		public enum WormUserId
		{
			Unauthenticated = 0,
			Admin = 1,
			TimeAdmin = 2
		}

		/// <summary>
		/// Native handle set by worm_init and passed to every instance call. It is reset to
		/// IntPtr.Zero after cleanup, which is how Dispose knows it has nothing left to release.
		/// </summary>
		internal IntPtr worm_context;

		/// <summary>
		/// CharSet.Ansi marshals mountPoint as a narrow, null-terminated string.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "worm_init")]
		private static extern int worm_init(
			[Out] out IntPtr worm_context,
			string mountPoint);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_cleanup")]
		private static extern int worm_cleanup(
			IntPtr worm_context);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_getVersion")]
		private static extern IntPtr worm_getVersion();

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_signatureAlgorithm")]
		private static extern IntPtr worm_signatureAlgorithm();

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_logTimeFormat")]
		private static extern IntPtr worm_logTimeFormat();

		/// <summary>
		/// Meant to be called twice, as LogMessageCertificate does: first with IntPtr.Zero to learn
		/// the length, then with a buffer of that size.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_getLogMessageCertificate")]
		private static extern int worm_getLogMessageCertificate(
			IntPtr worm_context,
			IntPtr publicKey,
			ref int certificateLength);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "worm_tse_registerClient")]
		private static extern int worm_tse_registerClient(
			IntPtr context,
			string clientId);

		/// <summary>
		/// Writes into caller-allocated memory; GetClient gives it room for exactly one Client
		/// structure.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_tse_listRegisteredClients")]
		private static extern int worm_tse_listRegisteredClients(
			IntPtr context,
			IntPtr clients);

		/// <summary>
		/// remainingRetries is a raw pointer so callers can pass IntPtr.Zero, as Login does, or a
		/// real int, as Login2 does.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_user_login")]
		private static extern int worm_user_login(
			IntPtr worm_context,
			WormUserId id,
			byte[] pin,
			int pinLength,
			IntPtr remainingRetries);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_user_change_puk")]
		private static extern int worm_user_change_puk(
            IntPtr worm_context,
			byte[] puk,
			int pukLength,
			byte[] newPuk,
			int newPukLength,
			IntPtr remainingRetries);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_user_change_pin")]
		private static extern int worm_user_change_pin(
           IntPtr worm_context,
           WormUserId id,
		   byte[] pin,
		   int pinLength,
		   byte[] newPin,
		   int newPinLength,
		   IntPtr remainingRetries);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_user_unblock")]
		private static extern int worm_user_unblock(
			IntPtr worm_context,
			WormUserId id,
			byte[] puk,
			int pukLength,
			byte[] newPin,
			int newPinLength,
			IntPtr remainingRetries);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_tse_updateTime")]
		private static extern int worm_tse_updateTime(
			IntPtr worm_context,
			UInt64 timestamp);

		/// <summary>
		/// response must point to memory owned by a WormTransactionResponse, which native code
		/// fills in.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "worm_transaction_start")]
		private static extern int worm_transaction_start(
			IntPtr context,
			string clientId,
			byte[] processData,
			UInt64 processDataLength,
			string processType,
			IntPtr response
		);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "worm_transaction_update")]
		private static extern int worm_transaction_update(
			IntPtr context,
			string clientId,
			UInt64 transactionNumber,
			byte[] processData,
			UInt64 processDataLength,
			string processType,
			IntPtr response
		);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "worm_transaction_finish")]
		private static extern int worm_transaction_finish(
			IntPtr context,
			string clientId,
			UInt64 transactionNumber,
			byte[] processData,
			UInt64 processDataLength,
			string processType,
			IntPtr response
		);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_tse_factoryReset")]
		private static extern int worm_tse_factoryReset(
			IntPtr context);

		/// <summary>
		/// Every secret goes with an explicit length, so the arrays need no terminator and are not
		/// treated as strings.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "worm_tse_setup")]
		private static extern int worm_tse_setup(
			IntPtr context,
			byte[] credentialSeed,
			int credentialSeedLength,
			byte[] adminPuk,
			int adminPukLength,
			byte[] adminPin,
			int adminPinLength,
			byte[] timeAdminPin,
			int timeAdminPinLength,
			string clientId);

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_tse_decommission")]
		private static extern int worm_tse_decommission(
			IntPtr context);
			
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, CharSet = CharSet.Ansi, EntryPoint = "worm_tse_runSelfTest")]
		private static extern int worm_tse_runSelfTest(
			IntPtr context,
			string clientId);

		///////////////////////////////
		// Export
		///////////////////////////////

		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_export_tar")]
		private static extern int worm_export_tar(
			IntPtr context,
			WormExportTarCallback callback,
			IntPtr callbackData);

		/// <summary>
		/// No CharSet is given, so clientId uses the default ANSI marshalling, the same as the
		/// other string entries.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_export_tar_filtered_time")]
		private static extern int worm_export_tar_filtered_time(
			IntPtr context,
			UInt64 startDate,
			UInt64 endDate,
			string clientId,
			WormExportTarCallback callback,
			IntPtr callbackData
		);

		/// <summary>
		/// The three output arrays are filled by native code up to the lengths passed;
		/// DeriveInitialCredentials fixes those lengths.
		/// </summary>
		[DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_user_deriveInitialCredentials")]
		private static extern int worm_user_deriveInitialCredentials(
			IntPtr context,
			byte[] seed,
			int seedLength,
			byte[] initialAdminPuk,
			int initialAdminPukLength,
			byte[] initialAdminPin,
			int initialAdminPinLength,
			byte[] initialTimeAdminPin,
			int initialTimeAdminPinLength);

		//////////////////////////////////////////////////////////////////////////

		private WormInfo info;

		/// <summary>
		/// Makes Dispose idempotent, so worm_cleanup runs at most once even if both Dispose and the
		/// finalizer run.
		/// </summary>
		private bool alreadyDisposed = false; 

		/// <summary>
		/// Builds a mount point such as "E:" from 'E'. If worm_init fails the constructor throws,
		/// but the finalizer still runs on the half-built object and calls worm_cleanup only if
		/// worm_context is non-zero.
		/// </summary>
		public WormAccess(char driveletter)
		{
            string mountPoint = driveletter.ToString() + ":";
			int res = worm_init(out worm_context, mountPoint);
			if (res != 0)
			{
				throw new WormException(res, "Failed to initialize");
			}
			// WormInfo is built over the same handle, so the state queries logged below already
			// reflect the just-opened device.
			this.info = new WormInfo(worm_context);

			Logger.Info($"Is decomissioned: {info.IsDecommisioned()}");
			Logger.Info($"HasPassedSelftest: {info.HasPassedSelftest()}");
			Logger.Info($"IsInitialized: {info.IsInitialized()}");
		}

        /// <summary>
        /// Native code writes into unmanaged memory, so the struct makes a round trip: copied out,
        /// filled, copied back. The block is freed on both the error and the success path.
        /// </summary>
        public Client GetClient() {
            Client client = new Client();
            IntPtr clientPtr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(Client)));
            // Copies a default Client into the fresh block so native code never reads
            // uninitialised memory. fDeleteOld is false because the block holds no earlier
            // structure.
            Marshal.StructureToPtr(client, clientPtr, false);

            int res = worm_tse_listRegisteredClients(worm_context, clientPtr);
            if (res != 0) {
                Marshal.FreeHGlobal(clientPtr);
                throw new WormException(res, $"Failed to worm_tse_listRegisteredClients: {res}");
            }
            Client clientResult = (Client) Marshal.PtrToStructure(clientPtr, typeof(Client));
            Marshal.FreeHGlobal(clientPtr);
            return clientResult;
        }

		/// <summary>
		/// Refreshes before returning, so callers see current device state. The same instance comes
		/// back each time, so earlier references see the refreshed values too.
		/// </summary>
		public WormInfo Info()
		{
			this.info.Refresh();
			return this.info;
		}

		//////////////////////////////////////////////////////////////////////////

		public string LogMessageCertificate()
		{
			// get the size needed for the output buffer
			int certificateLength = 0;

			// With a null buffer the native call only stores the needed size in certificateLength.
			// For example, if it stores 1200, the next step allocates 1200 bytes, since
			// SizeOf(byte) is 1.
			int result = worm_getLogMessageCertificate(worm_context, IntPtr.Zero, ref certificateLength);
            if (result != 0)
            {
                throw new WormException(result, "Failed to get log message certificate, error: " + result.ToString());
            }

            // allocate output buffer
            IntPtr publicKey = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(byte))*certificateLength);

			// retrieve log message certificate
			result = worm_getLogMessageCertificate(worm_context, publicKey, ref certificateLength);
			// The buffer is released before throwing, so a failed second call does not leak it.
			if (result != 0)
			{
				Marshal.FreeHGlobal(publicKey);
				throw new WormException(result, "Failed to get log message certificate, error: " + result.ToString());
			}

			// Read the key bytes into a string and return it
			byte[] byteArray = new byte[certificateLength];
			// Copies as many bytes as the second call reported, which may differ from the first
			// call's length.
			Marshal.Copy(publicKey, byteArray, 0, certificateLength);
			Marshal.FreeHGlobal(publicKey);

			// ASCII decoding turns any byte above 127 into '?', so the text is exact only for pure
			// ASCII content.
			return System.Text.Encoding.ASCII.GetString(byteArray);
		}

        //////////////////////////////////////////////////////////////////////////

        public static string Version()
        {
            // Needs no context, so it works before any WormAccess exists. PtrToStringAnsi copies
            // up to the first null, and the native pointer is not freed here.
            return Marshal.PtrToStringAnsi(worm_getVersion());
        }

        //////////////////////////////////////////////////////////////////////////

        public static string SignatureAlgorithm()
        {
            return Marshal.PtrToStringAnsi(worm_signatureAlgorithm());
        }

        //////////////////////////////////////////////////////////////////////////

        public static string LogTimeFormat()
        {
            return Marshal.PtrToStringAnsi(worm_logTimeFormat());
        }


        /// <summary>
        /// Returns the raw native status without throwing; callers must check it themselves.
        /// </summary>
        public int TseFactoryReset()
		{
			return worm_tse_factoryReset(worm_context);
		}

		public int TseSetup(byte[] credentialSeed, byte[] adminPuk, byte[] adminPin, byte[] timeAdminPin, string clientId)
		{

			// Lengths come from the arrays, so a null argument throws NullReferenceException
			// before the native call is made.
			return worm_tse_setup(worm_context, credentialSeed, credentialSeed.Length, adminPuk, adminPuk.Length, adminPin, adminPin.Length, timeAdminPin, timeAdminPin.Length, clientId);
		}

		/// <summary>
		/// Writes each byte as two uppercase hex digits; for example {0x0A, 0xFF} gives "0AFF".
		/// </summary>
		private static string ByteArrayToHexString(byte[] bytes)
		{
			return string.Join(string.Empty, Array.ConvertAll(bytes, b => b.ToString("X2")));
		}

		/// <summary>
		/// Throwing form: any non-zero status becomes a plain Exception carrying the code in its
		/// message.
		/// </summary>
		public void TseRunSelfTest(string clientId)
		{
			int retVal = worm_tse_runSelfTest(worm_context, clientId);
			if (retVal != 0)
			{
				throw new Exception("Failed to run self test, error: " + retVal.ToString());
			}
		}

        /// <summary>
        /// Status-returning form of the self test, for callers that branch on the code instead of
        /// catching.
        /// </summary>
        public int TseRunSelfTest2(string clientId) {
            return worm_tse_runSelfTest(worm_context, clientId);
        }

        /// <summary>
        /// Both PUKs are sent as ASCII bytes with explicit lengths. The retry count is reported
        /// only when the call fails: a non-zero status with 2 stored natively yields 2, while
        /// success always yields -1.
        /// </summary>
        public int ChangePuk(string puk, string newPuk, out int remainRetries)
		{
			byte[] pukBytes = System.Text.Encoding.ASCII.GetBytes(puk);
			byte[] newPukBytes = System.Text.Encoding.ASCII.GetBytes(newPuk);

			IntPtr remainRetriesPtr = Marshal.AllocHGlobal(sizeof(int));
			// Presetting -1 means that if native code does not write a count, the value read back
			// is -1 and not leftover memory.
			Marshal.WriteInt32(remainRetriesPtr, -1);
			int result = worm_user_change_puk(worm_context, pukBytes, pukBytes.Length, newPukBytes, newPukBytes.Length, remainRetriesPtr);
			Logger.Info($"ChangePuk res: {result}");
			if (result != 0) {
                Logger.Info("ChangePuk Try read remainRetries");
                if (remainRetriesPtr == IntPtr.Zero) {
                    Logger.Info("ChangePuk remainRetries null");
					remainRetries = -1;
				}
				else {
                    Logger.Info("ChangePuk read remainRetries");
                    remainRetries = Marshal.ReadInt32(remainRetriesPtr);
				}
                Logger.Info("ChangePuk end read remainRetries");
            }
			else
			{
				remainRetries = -1;
			}
			// Freed only after the count has been copied into remainRetries, on both branches.
			Marshal.FreeHGlobal(remainRetriesPtr);
			return result;
        }

        /// <summary>
        /// Same retry-count pattern as ChangePuk, but always for the Admin user id; the TimeAdmin
        /// PIN cannot be changed through this method.
        /// </summary>
        public int ChangePin(string pin, string newPin, out int remainRetries)
        {
            byte[] pinBytes = System.Text.Encoding.ASCII.GetBytes(pin);
            byte[] newPinBytes = System.Text.Encoding.ASCII.GetBytes(newPin);

            IntPtr remainRetriesPtr = Marshal.AllocHGlobal(sizeof(int));
            Marshal.WriteInt32(remainRetriesPtr, -1);
            int result = worm_user_change_pin(worm_context, WormUserId.Admin, pinBytes, pinBytes.Length, newPinBytes, newPinBytes.Length, remainRetriesPtr);
            Logger.Info($"ChangePin res: {result}");
            if (result != 0)
            {
                Logger.Info("ChangePin Try read remainRetries");
                if (remainRetriesPtr == IntPtr.Zero)
                {
                    Logger.Info("ChangePin remainRetries null");
                    remainRetries = -1;
                }
                else
                {
                    Logger.Info("ChangePin read remainRetries");
                    remainRetries = Marshal.ReadInt32(remainRetriesPtr);
                }
                Logger.Info("ChangePin end read remainRetries");
            }
            else
            {
                remainRetries = -1;
            }
            Marshal.FreeHGlobal(remainRetriesPtr);
            return result;
        }

        /// <summary>
        /// Unblocks the Admin user with the PUK and sets newPin, reporting remaining retries on
        /// failure as ChangePuk does.
        /// </summary>
        public int AdminUnblock(string adminPuk, string newPin, out int remainRetries)
        {
            byte[] pukBytes = System.Text.Encoding.ASCII.GetBytes(adminPuk);
            byte[] newPinBytes = System.Text.Encoding.ASCII.GetBytes(newPin);

            IntPtr remainRetriesPtr = Marshal.AllocHGlobal(sizeof(int));
            Marshal.WriteInt32(remainRetriesPtr, -1);
            int result = worm_user_unblock(worm_context, WormUserId.Admin, pukBytes, pukBytes.Length, newPinBytes, newPinBytes.Length, remainRetriesPtr);
            Logger.Info($"AdminUnblock res: {result}");
            if (result != 0)
            {
                Logger.Info("AdminUnblock Try read remainRetries");
                if (remainRetriesPtr == IntPtr.Zero)
                {
                    Logger.Info("AdminUnblock remainRetries null");
                    remainRetries = -1;
                }
                else
                {
                    Logger.Info("AdminUnblock read remainRetries");
                    remainRetries = Marshal.ReadInt32(remainRetriesPtr);
                }
                Logger.Info("AdminUnblock end read remainRetries");
            }
            else
            {
                remainRetries = -1;
            }
            Marshal.FreeHGlobal(remainRetriesPtr);
            return result;
        }

        /// <summary>
        /// Same native call as AdminUnblock, but for WormUserId.TimeAdmin; it still takes the PUK
        /// through the parameter named adminPuk.
        /// </summary>
        public int UnblockTimeAdmin(string adminPuk, string newPin, out int remainRetries)
        {
            byte[] pukBytes = System.Text.Encoding.ASCII.GetBytes(adminPuk);
            byte[] newPinBytes = System.Text.Encoding.ASCII.GetBytes(newPin);

            IntPtr remainRetriesPtr = Marshal.AllocHGlobal(sizeof(int));
            Marshal.WriteInt32(remainRetriesPtr, -1);
            int result = worm_user_unblock(worm_context, WormUserId.TimeAdmin, pukBytes, pukBytes.Length, newPinBytes, newPinBytes.Length, remainRetriesPtr);
            Logger.Info($"UnblockTimeAdmin res: {result}");
            if (result != 0)
            {
                Logger.Info("UnblockTimeAdmin Try read remainRetries");
                if (remainRetriesPtr == IntPtr.Zero)
                {
                    Logger.Info("UnblockTimeAdmin remainRetries null");
                    remainRetries = -1;
                }
                else
                {
                    Logger.Info("UnblockTimeAdmin read remainRetries");
                    remainRetries = Marshal.ReadInt32(remainRetriesPtr);
                }
                Logger.Info("UnblockTimeAdmin end read remainRetries");
            }
            else
            {
                remainRetries = -1;
            }
            Marshal.FreeHGlobal(remainRetriesPtr);
            return result;
        }

        /// <summary>
        /// Throws a plain Exception, not WormException, on any non-zero status.
        /// </summary>
        public void TseDecommission()
		{
			int retVal = worm_tse_decommission(worm_context);
			if (retVal != 0)
			{
				throw new Exception("Failed to decommission, error: " + retVal.ToString());
			}
		}

		/// <summary>
		/// Walks the store by calling WormEntry.first(this) and then next() until null, holding
		/// every entry in memory. If first returns null, the result is an empty list.
		/// </summary>
		public List<WormEntry> exportWormStore()
		{
			List<WormEntry> entryList = new List<WormEntry>();
			WormEntry current;
			for (current = WormEntry.first(this); current != null; current = current.next())
			{
				entryList.Add(current);
			}
			return entryList;
		}

		/// <summary>
		/// The marshaler keeps callback reachable for the duration of this call, and the wrapper
		/// passes no callback data.
		/// </summary>
		public void exportTar(WormExportTarCallback callback)
		{
			int res = worm_export_tar(worm_context, callback, IntPtr.Zero);
			if (res != 0)
			{
				throw new WormException(res, "Failed to export, error");
			}
		}

		/// <summary>
		/// The argument order here, with clientId first, differs from the native order, which takes
		/// the dates first; the call below reorders them.
		/// </summary>
		public void exportTarByDate(string clientId, UInt64 startDate, UInt64 endDate, WormExportTarCallback callback)
		{
			int res = worm_export_tar_filtered_time(worm_context, startDate, endDate, clientId, callback, IntPtr.Zero);

			if (res != 0)
			{
				throw new WormException(res, "Failed to export, error");
			}
		}

		/// <summary>
		/// Passes IntPtr.Zero for the retry pointer, so no remaining-retry count is available; use
		/// Login2 for that.
		/// </summary>
		public void Login(WormUserId id, byte[] PIN)
		{
			int retVal = worm_user_login(worm_context, id, PIN, PIN.Length, IntPtr.Zero);
			if (retVal != 0)
			{
				throw new Exception("Failed to log in, error: " + retVal.ToString());
			}
		}

		/// <summary>
		/// Same pattern as ChangePuk: allocate an int, preset it to -1, and read it back only when
		/// the status is non-zero.
		/// </summary>
		public int Login2(WormUserId id, byte[] PIN, out int remainRetries)
		{
            IntPtr remainRetriesPtr = Marshal.AllocHGlobal(sizeof(int));
            Marshal.WriteInt32(remainRetriesPtr, -1);
            int result = worm_user_login(worm_context, id, PIN, PIN.Length, remainRetriesPtr);
            Logger.Info($"Login res: {result}");
            if (result != 0)
            {
                Logger.Info("Login Try read remainRetries");
                if (remainRetriesPtr == IntPtr.Zero)
                {
                    Logger.Info("Login remainRetries null");
                    remainRetries = -1;
                }
                else
                {
                    Logger.Info("Login read remainRetries");
                    remainRetries = Marshal.ReadInt32(remainRetriesPtr);
                }
                Logger.Info("Login end read remainRetries");
            }
            else
            {
                remainRetries = -1;
            }
            Marshal.FreeHGlobal(remainRetriesPtr);
            return result;
        }

        /// <summary>
        /// Throws WormException on failure; RegisterClient2 returns the status instead.
        /// </summary>
        public void RegisterClient(string clientId)
		{
            int result = worm_tse_registerClient(worm_context, clientId);
            if (result != 0)
            {
                throw new WormException(result, "Failed to register Client");
            }
		}

        public int RegisterClient2(string clientId) {
            return worm_tse_registerClient(worm_context, clientId);
        }

        /// <summary>
        /// Seeds the derivation with the serial number bytes from a freshly refreshed Info(). When
        /// it returns, the result is always 0, because any non-zero status throws.
        /// </summary>
        public int DeriveInitialCredentials(out string _adminPuk, out string _adminPin, out string _timeAdminPin)
        {
            byte[] asciiBytes = Info().GetSerialNumBytes();


            // Fixed sizes: the outputs decode to a 6-character PUK and two 5-character PINs,
            // whatever the native side could otherwise produce.
            byte[] initialAdminPuk = new byte[6];
            byte[] initialAdminPin = new byte[5];
            byte[] initialTimeAdminPin = new byte[5];
            int retVal = worm_user_deriveInitialCredentials(worm_context, asciiBytes, asciiBytes.Length, initialAdminPuk, initialAdminPuk.Length, initialAdminPin, initialAdminPin.Length, initialTimeAdminPin, initialTimeAdminPin.Length);
            if (retVal != 0)
            {
                throw new WormException(retVal, "Failed to DeriveInitialCredentials");
            }
            _adminPuk = System.Text.Encoding.ASCII.GetString(initialAdminPuk);
            _adminPin = System.Text.Encoding.ASCII.GetString(initialAdminPin);
            _timeAdminPin = System.Text.Encoding.ASCII.GetString(initialTimeAdminPin);

            return retVal;
        }

        /// <summary>
        /// The timestamp is passed through unchanged; any non-zero status becomes a plain
        /// Exception.
        /// </summary>
        public void UpdateTime(UInt64 timestamp)
		{
			int retVal = worm_tse_updateTime(worm_context, timestamp);
			if (retVal != 0)
			{
				throw new Exception("Failed to set time, error: " + retVal.ToString());
			}
		}

        public int UpdateTime2(UInt64 timestamp) {
			return worm_tse_updateTime(worm_context, timestamp);
        }

        /// <summary>
        /// The response is created before the native call so its ptr is valid for native code to
        /// fill. On failure an exception is thrown and the response is not returned.
        /// </summary>
        public WormTransactionResponse TransactionStart(string clientId, byte[] processData, string processType)
		{
			WormTransactionResponse response = new WormTransactionResponse(this.worm_context);
			int retVal = worm_transaction_start(worm_context, clientId, processData, (ulong)processData.Length, processType, response.ptr);
			if (retVal != 0)
			{
				throw new Exception("Failed to start transaction, error: " + retVal.ToString());
			}
			return response;
		}

		/// <summary>
		/// Same call as TransactionStart, but it logs progress and throws WormException, so the
		/// caller can read the status code.
		/// </summary>
		public WormTransactionResponse TransactionStart2(string clientId, byte[] processData, string processType)
        {
            Logger.Info("TransactionStart2");
            var response = new WormTransactionResponse(worm_context);
            Logger.Info("rsp ok");
			int result = worm_transaction_start(worm_context, clientId, processData, (ulong)processData.Length, processType, response.ptr);
            if (result != 0)
            {
                throw new WormException(result, "Failed to start transaction");
            }
            return response;
        }

        /// <summary>
        /// Passes transactionNumber through unchanged, with a new response object for this step's
        /// output.
        /// </summary>
        public WormTransactionResponse TransactionUpdate(string clientId, UInt64 transactionNumber, byte[] processData, string processType)
		{
			WormTransactionResponse response = new WormTransactionResponse(this.worm_context);
			int retVal = worm_transaction_update(worm_context, clientId, transactionNumber, processData, (ulong)processData.Length, processType, response.ptr);
			if (retVal != 0)
			{
				throw new Exception("Failed to update transaction, error: " + retVal.ToString());
			}
			return response;
		}

        /// <summary>
        /// Same call as TransactionUpdate, but it throws WormException instead of a plain
        /// Exception.
        /// </summary>
        public WormTransactionResponse TransactionUpdate2(string clientId, UInt64 transactionNumber, byte[] processData, string processType) {
			WormTransactionResponse response = new WormTransactionResponse(worm_context);
			int result = worm_transaction_update(worm_context, clientId, transactionNumber, processData, (ulong)processData.Length, processType, response.ptr);
			if (result != 0)
			{
				throw new WormException(result, "Failed to update transaction");
			}
			return response;
        }

        /// <summary>
        /// Final step for the given transactionNumber, following the same response-allocation
        /// pattern as start and update.
        /// </summary>
        public WormTransactionResponse TransactionFinish(string clientId, UInt64 transactionNumber, byte[] processData, string processType)
		{
			WormTransactionResponse response = new WormTransactionResponse(this.worm_context);
			int retVal = worm_transaction_finish(worm_context, clientId, transactionNumber, processData, (ulong)processData.Length, processType, response.ptr);
			if (retVal != 0)
			{
				throw new Exception("Failed to finish transaction, error: " + retVal.ToString());
			}
			return response;
		}

        /// <summary>
        /// Same call as TransactionFinish, but it throws WormException instead of a plain
        /// Exception.
        /// </summary>
        public WormTransactionResponse TransactionFinish2(string clientId, UInt64 transactionNumber, byte[] processData, string processType)
        {
			WormTransactionResponse response = new WormTransactionResponse(this.worm_context);
			int result = worm_transaction_finish(worm_context, clientId, transactionNumber, processData, (ulong)processData.Length, processType, response.ptr);
			if (result != 0)
			{
				throw new WormException(result, "Failed to finish transaction");
			}
			return response;
        }

        /// <summary>
        /// Standard dispose pattern. Managed references are dropped only when called from Dispose,
        /// while the native handle is released on both the Dispose and finalizer paths. The cleanup
        /// status is not checked.
        /// </summary>
        protected virtual void Dispose(bool disposeManagedObjects)
		{
			if (alreadyDisposed)
			{
				return;
			}
			if (disposeManagedObjects)
			{
				this.info = null;
			}
			if (worm_context != IntPtr.Zero)
			{
				worm_cleanup(worm_context);
				// Zeroing the handle keeps a later call on this object from passing a released
				// context to native code.
				worm_context = IntPtr.Zero;
			}
			alreadyDisposed = true;
		}

		/// <summary>
		/// Runs only if Dispose was never called, and releases just the native handle.
		/// </summary>
		~WormAccess()
		{
			this.Dispose(false);
		}

		public void Dispose()
		{
			this.Dispose(true);
			// The handle is already released, so the finalizer is suppressed to avoid a redundant
			// second pass.
			GC.SuppressFinalize(this);
		}
	}
}
