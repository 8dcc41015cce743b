using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace libPCSC.pcscWrapper
{
    /// <summary>
    /// PCSC Wrapper class - This class is a pinvoke wrapper around winscard.dll, that make use of pritazo
    /// own PCSC dot NET Wrapper PCSC*Ex.cs as it is not a complete PCSC implementation, but
    /// some nice helpers were already done.
    /// 
    /// Basically, the PCSCWrapper only offers those functions currently, that are needed by the micro SD Card Reader
    /// so this class lacks may PCSC functions, that may be be necessary for other readers / purposes
    /// </summary>
    public class pcscWrapperLocal : MarshalByRefObject, IpcscWrapper
    {
        // Marshalling strings as PCSC Reader names should be enough
        const string pcscLib = "winscard.dll";
        pcscLogging myLogger;

        /// <summary>
        /// Holds the protocol that is used to make the connection
        /// </summary>
        static nuint Protocol = (nuint)Protocols.Tx;

        [DllImport(pcscLib, EntryPoint = "SCardEstablishContext")]
        internal static extern nuint SCardEstablishContext(
           [In]nuint dwScope,
           [In]nuint pvReserved1,
           [In]nuint pvReserved2,
           [In]
                    [Out] ref nuint phContext);
        [DllImport(pcscLib, EntryPoint = "SCardReleaseContext")]
        internal static extern nuint SCardReleaseContext([In] nuint hContext);
        [DllImport(pcscLib, EntryPoint = "SCardIsValidContext")]
        internal static extern nuint SCardIsValidContext([In] nuint hContext);
        [DllImport(pcscLib, EntryPoint = "SCardListReaders")]
        internal static extern nuint SCardListReaders(
              [In] nuint hContext,
              [In] byte[] mszGroups,
              [Out] byte[] mszReaders,
              [In, Out] ref nuint pcchReaders);
        [DllImport(pcscLib, EntryPoint = "SCardListReaderGroups")]
        internal static extern nuint SCardListReaderGroups(
        [In] nuint hContext,
        [Out] byte[] mszGroups,
        [In, Out] ref nuint pcchGroups);
        [DllImport(pcscLib, EntryPoint = "SCardConnect")]
        internal static extern nuint SCardConnect(
        [In] nuint hContext,
        [In] string szReader,
        [In] nuint dwShareMode,
        [In] nuint dwPreferredProtocols,
        [In, Out] ref nuint phCard,
        [In, Out] ref nuint pdwActiveProtocol);
        [DllImport(pcscLib, EntryPoint = "SCardReconnect")]
        internal static extern nuint SCardReconnect(
        [In] nuint hCard,
        [In] nuint dwShareMode,
        [In] nuint dwPreferredProtocols,
        [In] nuint dwInitialization,
        [In, Out] ref nuint pdwActiveProtocol);
        [DllImport(pcscLib, EntryPoint = "SCardDisconnect")]
        internal static extern nuint SCardDisconnect(
        [In] nuint hCard,
        [In] nuint dwDisposition);
        [DllImport(pcscLib, EntryPoint = "SCardBeginTransaction")]
        internal static extern nuint SCardBeginTransaction([In] nuint hCard);
        [DllImport(pcscLib, EntryPoint = "SCardEndTransaction")]
        internal static extern nuint SCardEndTransaction(
        [In] nuint hCard,
        [In] nuint dwDisposition);
        [DllImport(pcscLib, EntryPoint = "SCardTransmit")]
        internal static extern nuint SCardTransmit(
        [In] nuint hCard,
        [MarshalAs(UnmanagedType.Struct)] ref SCARD_IO_REQUEST sendPci,
        [In] byte[] pbSendBuffer,
        [In] nuint cbSendLength,
        [MarshalAs(UnmanagedType.Struct)] ref SCARD_IO_REQUEST recvPci,
        [Out] byte[] pbRecvBuffer,
        [In, Out] ref nuint pcbRecvLength);
        [DllImport(pcscLib, EntryPoint = "SCardControl")]
        internal static extern nuint SCardControl(
        [In] nuint hCard,
        [In] nuint dwControlCode,
        [In] byte[] pbSendBuffer,
        [In] nuint cbSendLength,
        [Out] byte[] pbRecvBuffer,
        [In] nuint pcbRecvLength,
        [In, Out] ref nuint lpBytesReturned);
        [DllImport(pcscLib, EntryPoint = "SCardStatus")]
        internal static extern nuint SCardStatus(
        [In] nuint hCard,
        [In, Out] StringBuilder szReaderName,
        [In, Out] ref nuint pcchReaderLen,
        [In, Out] ref nuint pdwState,
        [In, Out] ref nuint pdwProtocol,
        [Out] byte[] pbAtr,
        [In, Out] ref nuint pcbAtrLen);
        [DllImport(pcscLib, EntryPoint = "SCardGetStatusChange")]
        internal static extern nuint SCardGetStatusChange(
        [In] nuint hContext,
        [In] nuint dwTimeout,
        [In, Out] READERSTATE32[] rgReaderStates,
        [In] nuint cReaders);
        [DllImport(pcscLib, EntryPoint = "SCardGetStatusChange")]
        internal static extern nuint SCardGetStatusChange(
        [In] nuint hContext,
        [In] nuint dwTimeout,
        [In, Out] READERSTATE64[] rgReaderStates,
        [In] nuint cReaders);
        [DllImport(pcscLib, EntryPoint = "SCardCancel")]
        internal static extern nuint SCardCancel([In] nuint hContext);
        [DllImport(pcscLib, EntryPoint="SCardGetAttrib")]
        internal static extern nuint SCardGetAttrib(
        [In]nuint hCard, 
        [In]nuint dwAttrId, 
        [Out]byte[] pbAttr, 
        [In, Out]ref nuint pcbAttrLen);
        [DllImport(pcscLib, EntryPoint="SCardSetAttrib")]
        internal static extern nuint SCardSetAttrib(
        [In]nuint hCard, 
        [In]nuint dwAttrId, 
        [In]byte[] pbAttr, 
        [In]nuint cbAttrLen);
        
        /// <summary>
        /// Constructor class 
        /// </summary>
        /// <returns></returns>
        public pcscWrapperLocal()
        {
            // Any failure to create the logger or register the DLL map is swallowed. If the logger
            // was not created, myLogger stays null and the first logging call will throw.
            try
            {
                myLogger = new pcscLogging();
                DllMap.Register(Assembly.GetExecutingAssembly());
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Identifies, if this class instance is local or created for remoting over sockets
        /// </summary>
        public bool IsRemotingClass
        {
            get { return false; }
        }

        /// <summary>
        /// Sets the protocol vor the connect calls. If you will open a Connection using the first call of Connect, you must set the exact protocol here for it to have effect, otherwise it 
        /// will fall back to the default protoco "Tx" used by the micro SD card reader
        /// </summary>
        /// <param name="protocol"></param>
        public static void SetProtocol(Protocols protocol)
        {
            // Stored in a static field, so the new protocol applies to every instance and to the
            // next Connect(hContext, sReader).
            Protocol = (nuint)protocol;
        }

        /// <summary>
        /// Wrapper around SCardEstablishContext. This implementation does NOT use the None parameter that some OS do not support.
        /// </summary>
        /// <returns></returns>
        public nuint EstablishContext()
        {
            // Scope 0 is passed as the default scope.
            return EstablishContext((nuint)0);
        }

        /// <summary>
        /// Wrapper around SCardIsValidContext
        /// </summary>
        /// <param name="hContext">PCSC Context handle</param>
        /// <param name="hCard">PCSC Card handle</param>
        /// <returns></returns>
        public nuint IsValidContext(nuint hContext, nuint hCard)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            nuint nRetVal = SCardIsValidContext(hContext);
            // A failed check returns SCARD_INVALID_HANDLE in place of the context, so callers
            // compare the result with the handle they passed in.
            if (!ReturnValues.IsRet(nRetVal, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                hContext = Globals.SCARD_INVALID_HANDLE;
            }
            return hContext;
        }

        /// <summary>
        /// Wrapper around SCardEstablisContext per overridden definition, initializing a PCSC context. Some OS do not support None as parameter.
        /// You must specify the scope as described by Microsoft: Scope of the resource manager context. May be one of the following: 
        /// SCARD_SCOPE_USER; open the context in the user scope, which is used for all dynamic and persistent data. 
        /// SCARD_SCOPE_TERMINAL; open the context in the terminal scope, which is used for all volatile data. 
        /// SCARD_SCOPE_SYSTEM; open the context in the system scope, which is used for all dynamic and persistent data for all readers.
        /// 
        /// This can be used to open a context another way than local computer (e.g. "ON TERMINAL CONNECTION OPEN"), but it means, that all following invocations
        /// MUST use a PCSC context handle established with this same scope - context handle, scope, protocol must agree with each other.
        /// Under normal circumstances, there should be no need to override this method and just use the local context as scope
        /// </summary>
        /// <param name="Scope"></param>
        /// <returns></returns>
        public nuint EstablishContext(nuint Scope)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            nuint hContext = UIntPtr.Zero;
            nuint Ret = SCardEstablishContext(Scope, UIntPtr.Zero, UIntPtr.Zero, ref hContext);
            myLogger.LogAsHex("Returned Handle:", hContext, LogLevel.Debug);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                // On failure the invalid-handle sentinel is returned instead of throwing. Callers
                // must test for it before using the context.
                hContext = Globals.SCARD_INVALID_HANDLE;
            }
            return hContext;
        }

        /// <summary>
        /// Wrapper around SCardReleaseContext, that terminates any currently running call like SCardStatus and closes the pcscContext
        /// </summary>
        /// <param name="hContext"></param>
        public nuint ReleaseContext(nuint hContext)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            // Destroy All Tasks That Might be Open
            SCardCancel(hContext);
            nuint Ret = SCardReleaseContext(hContext);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            return Ret;
        }

        /// <summary>
        /// Wrapper around SCardListReaders, that searches for all connected readers
        /// </summary>
        /// <param name="hContext"></param>
        /// <returns></returns>
        public string[] ListReaders(nuint hContext)
        {
            nuint BufferLength = UIntPtr.Zero;
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            // To find the needed buffer length, call the method in querry mode
            nuint Ret = SCardListReaders(hContext, null, null, ref BufferLength);
            if (ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_E_NO_READERS_AVAILABLE))
            {
                myLogger.Log(" No Readers connected !", LogLevel.Debug);
                myLogger.LogResult(ReturnValues.UIntRet(Ret));
                // Callers must handle null here; ReaderExists and watchReaders both check for it.
                return null;
            }
            if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                myLogger.LogResult(ReturnValues.UIntRet(Ret));
                throw new pcscException(Ret);
            }
            // now prepare queryy for the actual call
            byte[] mszReaders = new byte[(int)BufferLength];

            // Do the actual call
            Ret = SCardListReaders(hContext, null, mszReaders, ref BufferLength);
            if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                myLogger.LogResult(ReturnValues.UIntRet(Ret));
                throw new pcscException(Ret);
            }
            // we have a null seperated multi string - unfortunately, this can not be marshalled to a simple C# Type, so we have to convert it.
            // As outlined as Microsoft unsafe string type, now we convert the byte array buffer to a C# string array:
            // the StringSplitOptions.RemoveEmptyEntries removes the last entry which is empty
            string[] strReader = Encoding.ASCII.GetString(mszReaders).Split(new char[] { '\0' }, StringSplitOptions.RemoveEmptyEntries);
            myLogger.Log(" Reader Found", strReader, LogLevel.Debug);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            return strReader;
        }

        /// <summary>
        /// Helper function that checks whether a Reader exists or not
        /// </summary>
        /// <param name="hContext"></param>
        /// <param name="ReaderName"></param>
        /// <returns></returns>
        public bool ReaderExists(nuint hContext, string ReaderName)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            myLogger.Log("Reader: " + ReaderName, LogLevel.Debug);
            string[] readers = ListReaders(hContext);
            bool ReaderFound = false;
            if (readers != null)
            {
                foreach (string s in readers)
                {
                    // The match is exact and ordinal, including case and any version text in the
                    // name.
                    if (s.Equals(ReaderName))
                    {
                        ReaderFound = true;
                        break;
                    }
                }
            }
            myLogger.Log("Reader Found: ", ReaderFound.ToString(), LogLevel.Debug);
            return ReaderFound;
        }

        /// <summary>
        /// Helper function, that returns a list of structs containing a PCSC reader state called "readerChange" for all readers found.
        /// To determine which readers are empty for example, you can call myList.where(s => ((s.NewState & readerChange.SCARD_STATE_PRESENT) == 0)).ToList()
        /// </summary>
        /// <param name="hContext"></param>
        /// <returns></returns>
        public readerChange[] watchReaders(nuint hContext)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            // Fill the Readers array to make the API call
            int RCount = 0;
            string[] Readers = ListReaders(hContext);
            if (Readers != null)
            {
                RCount = Readers.Length;
            }
            // Slot 0 is kept for the PnP notification pseudo-reader, so the array is always one
            // longer than the reader list. With no readers it still has one entry, and the wait
            // then ends only when a reader is added or removed.
            READERSTATE32[] ReaderState = new READERSTATE32[RCount + 1];
            ReaderState[0].cbAtr = 0;
            ReaderState[0].dwCurrentState = 0;
            ReaderState[0].dwEventState = 0;
            ReaderState[0].pvUserData = IntPtr.Zero;
            ReaderState[0].szReader = @"\\?PnP?\NOTIFICATION";
            // fill the other fields if Readers are found
            if (Readers != null)
            {
                for (int i = 0; i < Readers.Length; i++)
                {
                    ReaderState[i + 1].szReader = Readers[i];
                    ReaderState[i + 1].dwCurrentState = 0;
                }
            }
            // get the call number parameter
            nuint RCount2 = (nuint)ReaderState.Length;
            // Make initial call in polling mode (zero timeout) to obtain the current states
            nuint Ret = GetStatusChange(hContext, UIntPtr.Zero, ReaderState, RCount2);
            // A timeout is accepted from the zero-timeout snapshot, because the event states it
            // fills in are still used as the baseline for the next call.
            if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS) && !ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_E_TIMEOUT))
            {
                myLogger.LogResult(ReturnValues.UIntRet(Ret));
                return null;
            }
            // now make the 2nd call, waiting for a change
            // set the dwCurrentState to the returned state, as we made already one loop ;)
            for (int i = 0; i < ReaderState.Length; i++)
            {
                // Copying each event state into the current state makes the next call block until
                // something differs from the snapshot just taken. Leaving the current state at
                // zero would make the next call return at once.
                ReaderState[i].dwCurrentState = ReaderState[i].dwEventState;
            }
            // Do the Actual call in infinite mode
            Ret = GetStatusChange(hContext, Globals.SCARD_INFINITE, ReaderState, RCount2);
            if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                return null;
            }
            // The result has one entry per array slot, including the PnP notification at index 0.
            // Callers that want only real readers have to skip that entry.
            readerChange[] returnValue = new readerChange[ReaderState.Length];
            for (int i = 0; i < ReaderState.Length; i++)
            {
                returnValue[i] = new readerChange();
                // cbAtr is the ATR length the call reported for this slot, so the copy takes only
                // the valid bytes and not the whole fixed buffer.
                returnValue[i].ATR = new byte[ReaderState[i].cbAtr];
                for (int j = 0; j < ReaderState[i].cbAtr; j++)
                {
                    returnValue[i].ATR[j] = ReaderState[i].rgbAtr[j];
                }
                returnValue[i].Reader = ReaderState[i].szReader;
                returnValue[i].OldState = ReaderState[i].dwCurrentState;
                returnValue[i].NewState = ReaderState[i].dwEventState;
            }
            return returnValue;
        }

        /// <summary>
        /// SCardGetStatusChange for READERSTATE32 arrays: a 64-bit runtime outside Windows (pcsc-lite) takes
        /// READERSTATE64, so the states are copied over for the call and back.
        /// </summary>
        static nuint GetStatusChange(nuint hContext, nuint dwTimeout, READERSTATE32[] ReaderStates, nuint cReaders)
        {
            if (OperatingSystem.IsWindows() || !HelperClass.Is64BitRuntime())
            {
                return SCardGetStatusChange(hContext, dwTimeout, ReaderStates, cReaders);
            }
            READERSTATE64[] RS64 = new READERSTATE64[ReaderStates.Length];
            for (int i = 0; i < ReaderStates.Length; i++)
            {
                RS64[i].szReader = ReaderStates[i].szReader;
                RS64[i].dwCurrentState = ReaderStates[i].dwCurrentState;
            }
            nuint Ret = SCardGetStatusChange(hContext, dwTimeout, RS64, cReaders);
            for (int i = 0; i < ReaderStates.Length; i++)
            {
                ReaderStates[i].dwEventState = (uint)RS64[i].dwEventState;
                ReaderStates[i].cbAtr = (uint)RS64[i].cbAtr;
                ReaderStates[i].rgbAtr = RS64[i].rgbAtr;
            }
            return Ret;
        }

        /// <summary>
        /// Helper method that returns a casted Reader State for either 64 or 32bit variant depending on System version to be passed on to C# function calls.
        /// As readerState is an internal structure that must not be used outside, it has been casted into object, so that the cast can be performed within this class.
        /// Hence, those two read/writeach access functions getReaderState and setReaderState are kind of inversely typed.
        /// </summary>
        /// <param name="hContext"></param>
        /// <param name="sReader"></param>
        /// <returns></returns>
        public object getReaderState(nuint hContext, string sReader)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            myLogger.Log("Reader : ", sReader, LogLevel.Debug);
            // Fill the ReaderStates Struct for For Single call - this is the first part of a poll call
            if (!OperatingSystem.IsWindows() && HelperClass.Is64BitRuntime())
            {
                // build the struct for first call 64 bit
                READERSTATE64[] ReaderStates = new READERSTATE64[1];
                READERSTATE64 ReaderState = default(READERSTATE64);
                ReaderState.szReader = sReader;
                ReaderState.dwCurrentState = 0;
                ReaderStates[0] = ReaderState;
                // now make a querry call to the PCSC driver using SCardGetStatusChange in order to obtain the current
                // card reader state
                nuint lRet = SCardGetStatusChange(hContext, UIntPtr.Zero, ReaderStates, 1);
                if (!ReturnValues.IsRet(lRet, PCSC_RETURN.SCARD_S_SUCCESS))
                {
                    // On failure the event state is forced to 4 and every other bit is left at
                    // zero. PRESENT is therefore clear, and callers see the reader as empty or
                    // without a valid card.
                    ReaderState.dwEventState = 4ul;
                    ReaderStates[0] = ReaderState;
                }
                return ReaderStates[0];
            }
            else
            {
                // build the struct for first call 32 bit
                READERSTATE32[] ReaderStates = new READERSTATE32[1];
                READERSTATE32 ReaderState = default(READERSTATE32);
                ReaderState.szReader = sReader;
                ReaderState.dwCurrentState = 0;
                ReaderStates[0] = ReaderState;
                nuint lRet = SCardGetStatusChange(hContext, UIntPtr.Zero, ReaderStates,1);
                if (!ReturnValues.IsRet(lRet, PCSC_RETURN.SCARD_S_SUCCESS))
                {
                    ReaderState.dwEventState = 4u;
                    ReaderStates[0] = ReaderState;
                }
                return ReaderStates[0];
            }
        }
        /// <summary>
        /// Helper function, that detects, whether the Card terminal is empty - this will not tell you about a Microsoft pin pad, with its casette one
        /// but should work for all other cardreaders - go ahead and test it, the pin pad case has to have a casette and card ;)
        /// </summary>
        /// <param name="hContext"></param>
        /// <param name="sReader"></param>
        /// <returns></returns>
        public bool ReaderEmpty(nuint hContext, string sReader)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            myLogger.Log("Reader : ", sReader, LogLevel.Debug);
            if (!OperatingSystem.IsWindows() && HelperClass.Is64BitRuntime())
            {
                READERSTATE64 RS64;
                RS64 = (READERSTATE64)getReaderState(hContext, sReader);
                myLogger.LogResult(PCSC_RETURN.SCARD_S_SUCCESS);
                if (HelperClass.Is64BitRuntime())
                {
                    ulong newState = RS64.dwEventState;
                    return (newState & readerChange.SCARD_STATE_PRESENT) == 0;
                }
                else
                {
                    uint newState = (uint)RS64.dwEventState;
                    return (newState & readerChange.SCARD_STATE_PRESENT) == 0;
                }
            }
            else
            {
                READERSTATE32 RS32;
                RS32 = (READERSTATE32)getReaderState(hContext, sReader);
                myLogger.LogResult(PCSC_RETURN.SCARD_S_SUCCESS);
                uint newState = RS32.dwEventState;
                return (newState & readerChange.SCARD_STATE_PRESENT) == 0;
            }
        }
        /// <summary>
        /// simple Getter for the PCSC protocol established as Connection
        /// </summary>
        /// <returns></returns>
        public nuint GetProtocol()
        {
            return Protocol;
        }
        /// <summary>
        /// Check whether a card is connected and supports the protocol defined.
        /// </summary>
        /// <param name="hContext"></param>
        /// <param name="sReader"></param>
        /// <returns></returns>
        public bool ReaderValidCard(nuint hContext, string sReader)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            myLogger.Log("Reader : ", sReader, LogLevel.Debug);
            // A card counts as valid only when it is present and not mute, meaning it did not give
            // an unusable answer to reset.
            if (!OperatingSystem.IsWindows() && HelperClass.Is64BitRuntime())
            {
                READERSTATE64 RS64;
                RS64 = (READERSTATE64)getReaderState(hContext, sReader);
                myLogger.LogResult(PCSC_RETURN.SCARD_S_SUCCESS);
                if (HelperClass.Is64BitRuntime())
                {
                    ulong newState = RS64.dwEventState;
                    ulong nMute = newState & readerChange.SCARD_STATE_MUTE;
                    ulong nPresent = newState & readerChange.SCARD_STATE_PRESENT;
                    return (nMute == 0) && (nPresent != 0);
                }
                else
                {
                    uint newState = (uint)RS64.dwEventState;
                    uint nMute = newState & readerChange.SCARD_STATE_MUTE;
                    uint nPresent = newState & readerChange.SCARD_STATE_PRESENT;
                    return (nMute == 0) && (nPresent != 0);
                }
            }
            else
            {
                READERSTATE32 RS32;

                RS32 = (READERSTATE32)getReaderState(hContext, sReader);
                myLogger.LogResult(PCSC_RETURN.SCARD_S_SUCCESS);
                uint newState = RS32.dwEventState;
                uint nMute = newState & readerChange.SCARD_STATE_MUTE;
                uint nPresent = newState & readerChange.SCARD_STATE_PRESENT;
                return (nMute == 0) && (nPresent != 0);
            }
        }
        /// <summary>
        /// Wrapper around SCardConnect with a default share mode (shared) for the class micro SD Card Reader.
        /// </summary>
        /// <param name="hContext"></param>
        /// <param name="sReader"></param>
        /// <returns></returns>
        public nuint Connect(nuint hContext, string sReader)
        {
            // pass on protocol default
            nuint Protocol = pcscWrapperLocal.Protocol;
            // Share mode 2 is shared. The protocol recorded by the last successful connect, or by
            // SetProtocol, is passed as the preferred protocol.
            nuint hCard = Connect(hContext, sReader, (nuint)2, ref Protocol);
            // Connect returns a card handle, not a status code, and a failed connect throws
            // instead of returning, so this comparison does not test whether the connect
            // succeeded.
            if (ReturnValues.IsRet(hCard, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                // pass on the set protocol for later calls
                pcscWrapperLocal.Protocol = Protocol;
            }
            return hCard;
        }

        /// <summary>
        /// Wrapper around SCardConnect - full support for share mode definition and
        /// receiving the protocol used - in all other cases, the protocol has to be set to the 
        /// class Protocol Property, otherwise subsequent calls might fail. This implementation 
        /// automatically sets this value - all other implementations must do so too.
        /// </summary>
        /// <param name="hContext"></param>
        /// <param name="sReader"></param>
        /// <param name="dwShareMode"></param>
        /// <param name="dwProtocol"></param>
        /// <returns></returns>
        public nuint Connect(nuint hContext, string sReader, nuint dwShareMode, ref nuint dwProtocol)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            myLogger.Log("Reader : ", sReader, LogLevel.Debug);
            // first create hCard
            nuint hCard = UIntPtr.Zero;
            nuint pdwActiveProtocol = Protocol;
            // The preferred protocol comes from dwProtocol. pdwActiveProtocol is only an out slot
            // that the native call overwrites with the protocol actually chosen.
            nuint Ret = SCardConnect(hContext, sReader, dwShareMode, dwProtocol, ref hCard, ref pdwActiveProtocol);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            if (ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                // pass as per initial protocol 
                Protocol = pdwActiveProtocol;
                dwProtocol = pdwActiveProtocol;
                return hCard;
            }
            throw new pcscException(Ret);
        }

        /// <summary>
        /// Wrapper around SCardTransmit, that sends a command in protocol T0 or T1 (depending on value of paramert dwProtocol) to the terminal
        /// T0 uses SCARD_T0_PCI IO protocol
        /// T1 and Tx use SCARD_T1_PCI IO protocol
        /// 
        /// On receive this function is agnostic of T0/T1, thus, returns just the remaining buffer received from SCardTransmit
        /// </summary>
        /// <param name="hCard"></param>
        /// <param name="Command"></param>
        /// <param name="dwProtocol"></param>
        /// <returns></returns>
        public byte[] Transmit(nuint hCard, byte[] Command, nuint dwProtocol)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("CardHandle : ", hCard, LogLevel.Debug);
            myLogger.Log("Data : ", Command, LogLevel.Debug);
            myLogger.LogAPDU(Command, true);
            // The request APDU is logged a second time here on a separate thread. Its output can
            // interleave with the synchronous entry just written and with the response entry, so
            // log order may not match wire order.
            Thread t1 = new Thread(() => myLogger.LogAPDU(Command, true));
            t1.Start();
            // Prepare Buffers
            byte[] cBuffer = new byte[8192];
            nuint cbBuffer = (nuint)cBuffer.Length;

            SCARD_IO_REQUEST tSend, tRecv;
            nuint Ret;
            // Set IO_Protocol
            if (dwProtocol == (nuint)Protocols.T1 || dwProtocol == (nuint)Protocols.Tx)
            {
                tSend = SCARD_IO_REQUEST.T1;
                tRecv = SCARD_IO_REQUEST.T1;
            }
            else if (dwProtocol == (nuint)Protocols.T0)
            {
                tSend = SCARD_IO_REQUEST.T0;
                tRecv = SCARD_IO_REQUEST.T0;
            }
            else
            {
                myLogger.Log(" Unknown IO Protocol!!", LogLevel.Error);
                throw new pcscException((nuint)0x8010001F);
            }
            // Do the actual call to PCSC Driver
            nuint cCommand = (nuint)Command.Length;
            // Responses are limited to the 8192-byte receive buffer. On return, cbBuffer holds the
            // number of bytes actually received, and only that many are copied out.
            Ret = SCardTransmit(hCard, ref tSend, Command, cCommand, ref tRecv, cBuffer, ref cbBuffer);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            if (ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                // parse the return value to a bytes array
                byte[] ReturnBytes = new byte[(int)cbBuffer];
                for (int i = 0; i < (int)cbBuffer; i++)
                {
                    ReturnBytes[i] = cBuffer[i];
                }
                myLogger.Log("Ret. : ", ReturnBytes, LogLevel.Debug);
                // log response telegram
                Thread t2 = new Thread(() => myLogger.LogAPDU(ReturnBytes, false));
                t2.Start();
                return ReturnBytes;
            }
            throw new pcscException(Ret);
        }

        /// <summary>
        /// This function polls the reader and its current state by invoking the PCSC SCardStatus command.
        /// This call has been made due to problems, that used to appear in Version 2.x of the micro SD Driver
        /// with some OEM ifd handler classes, that needed a status call before eCt_ExecuteList to work properly - 
        /// since then, this as a workaround, but fortunately has not been needed again ever since
        /// </summary>
        /// <param name="hCard"></param>
        public void ReaderPoll(nuint hCard)
        {
            StringBuilder Reader = new StringBuilder();
            nuint ReaderLength = 0;
            nuint State = 0;
            nuint Protocol = 0;
            nuint AtrLength = 0;
            byte[] ATR = new byte[256];
            // the only usage of this function so far ignores return codes...
            SCardStatus(hCard, Reader, ref ReaderLength, ref State, ref Protocol, ATR, ref AtrLength);
        }
        /// <summary>
        /// Wrapper around PCSC SCardBeginTransaction - this is required in class microSdCardReader as we like to control 
        /// the correct poweroff of the card, which is impossible under some OS and PCSC Driver implementations - however, some require a poweroff
        /// otherwise they will send very long reconnect alerts, if a card is removed, and the driver thus cannot shut off the card itself.
        /// </summary>
        /// <param name="hCard"></param>
        /// <returns></returns>
        public nuint BeginTransAction(nuint hCard)
        {
            // Failure throws here, unlike EndTransAction and Disconnect, which return the raw code
            // for the caller to check.
            nuint Ret = SCardBeginTransaction(hCard);
            if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
            {
                throw new pcscException(Ret);
            }
            return Ret;
        }
        /// <summary>
        /// Wrapper around PCSC SCardEndTransaction - This is required in class microSdCardReader as we like to control 
        /// the correct poweroff of the card, which is impossible under some OS and PCSC Driver implementations - however, some require a poweroff
        /// otherwise they will send very long reconnect alerts, if a card is removed, and the driver thus cannot shut off the card itself.
        /// </summary>
        /// <param name="hCard"></param>
        /// <param name="dwDisposition"></param>
        /// <returns></returns>
        public nuint EndTransAction(nuint hCard, nuint dwDisposition)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("CardHandle : ", hCard, LogLevel.Debug);
            myLogger.LogAsHex("Disposition : ", dwDisposition, LogLevel.Debug);
            nuint Ret = SCardEndTransaction(hCard, dwDisposition);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            return Ret;
        }
        /// <summary>
        /// SCardDisconnect PCSC Wrapper that closes Connection to a Card Terminal
        /// </summary>
        /// <param name="hCard"></param>
        /// <param name="dwDisposition"></param>
        /// <returns></returns>
        public nuint Disconnect(nuint hCard, nuint dwDisposition)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("CardHandle : ", hCard, LogLevel.Debug);
            myLogger.LogAsHex("Disposition : ", dwDisposition, LogLevel.Debug);
            nuint Ret = SCardDisconnect(hCard, dwDisposition);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            return Ret;
        }

        /// <summary>
        /// This method parses a reader connection to the Windows PCSC terminal type IOCTL codes, to determine whether a Terminal supports direct input of a PIN.
        /// It returns the list of Terminal features reported by the reader, or an empty feature set if the query fails.
        /// </summary>
        /// <param name="hCard"></param>
        /// <returns></returns>
        public TerminalFeatures getTerminalFeatures(nuint hCard)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("CardHandle : ", hCard, LogLevel.Debug);
            try
            {
                // build PCSC control code for this action (this is the officially documented one in the Microsoft MSDN library!)

                byte[] outBuffer = new byte[1024];
                nuint outLen = (nuint)outBuffer.Length;
                nuint reqLen = 0;
                // do the effective PCSC call
                nuint Ret = SCardControl(hCard, HelperClass.CTL_CODE(49, 3400, 0, 0), null, reqLen, outBuffer, outLen, ref outLen);
                myLogger.LogResult(ReturnValues.UIntRet(Ret));
                if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS))
                    return new TerminalFeatures();
                return new TerminalFeatures(outBuffer, outLen);
            }
            catch (Exception)
            {
                return new TerminalFeatures();
            }
        }

        /// <summary>
        /// SCardControl PCSC Wrapper that sends a command Section described as by the PCSC API (same as SCardControl API from Microsoft) to the PCSC driver in OS, that serves the Pin Terminal.
        /// This requires, that you know a special command. Normal Card Terminal won't support this, none the less, ou will get valid responses!
        /// Normal card terminals will silently reject your call and return PCSC_RETURN.SCARD_S_SUCCESS, but return buffer will be empty or no more information available.
        /// </summary>
        /// <param name="hCard"></param>
        /// <param name="CTLCODE"></param>
        /// <param name="Command"></param>
        /// <param name="CommandLength"></param>
        /// <returns></returns>
        public byte[] SCardControl(nuint hCard, nuint CTLCODE, byte[] Command, nuint CommandLength)
        {

            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("CardHandle : ", hCard, LogLevel.Debug);
            // initialize buffers
            byte[] Buffer = new byte[2048];
            nuint BufferLength = (nuint)Buffer.Length;
            // BufferLength is both the input capacity and the ref that receives the reply length.
            // After the call it holds the returned byte count, and zero bytes returns null.
            nuint Ret = SCardControl(hCard, CTLCODE, Command, CommandLength, Buffer, BufferLength, ref BufferLength);
            myLogger.LogResult(ReturnValues.UIntRet(Ret));
            if (!ReturnValues.IsRet(Ret, PCSC_RETURN.SCARD_S_SUCCESS) || BufferLength == UIntPtr.Zero)
            {
                return null;
            }
            byte[] returnBuffer = new byte[(int)BufferLength];
            for (int i = 0; i < (int)BufferLength; i++)
            {
                returnBuffer[i] = Buffer[i];
            }
            return returnBuffer;
        }

        /// <summary>
        /// IpcscWrapper interface implementation - this local wrapper does not support extended length
        /// </summary>
        bool IpcscWrapper.SupportsExtendedLength()
        {
            return false;
        }
    }
}
