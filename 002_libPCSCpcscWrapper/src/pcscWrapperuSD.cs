/*
 * Emulates a PC/SC smart-card reader on a removable FAT or FAT32 volume labelled SD_TCOS that
 * holds a data file and a status file, so card commands become file writes and reads. Transmit
 * frames a command with a two-byte length header into one 512-byte block and writes it to the data
 * file. It then polls the status file until the card reports done and reads the framed response
 * back from the data file. Card presence is rechecked on most calls through updateCard, which
 * verifies the cached drive or rescans every drive under a lock. Context and card handles are
 * fixed constants, and watchReaders blocks until the card state changes or ReleaseContext sets the
 * cancel flag.
 */
using System;
using System.IO;
using System.Threading;

namespace libPCSC.pcscWrapper
{
	public class pcscWrapperuSD : IpcscWrapper
	{
        public bool IsRemotingClass => false;
        /// <summary>
        /// Supplies the reader name, the ATR and the status-polling retry count and sleep time.
        /// </summary>
        private microSdConfiguration myConfig;
		private pcscLogging myLogger;
		private DriveInfo myDrive;
		/// <summary>
		/// Set by ReleaseContext and cleared only by EstablishContext(Scope); both watchReaders
		/// loops exit once it is true.
		/// </summary>
		private bool bCancelling;
		/// <summary>
		/// Written only by Init, from a fresh drive search; later presence checks do not update it.
		/// </summary>
		public bool bCardV1Present = false;
        /// <summary>
        /// Serializes locateCard, so concurrent scans cannot interleave their resets and
        /// assignments of myDrive.
        /// </summary>
        private object thisLock = new object();

        /// <summary>
        /// Uses configuration "V1" and does not search for a drive; the first search happens in
        /// Init or the first updateCard.
        /// </summary>
        public pcscWrapperuSD()
		{
			myLogger = new pcscLogging();
			myConfig = new microSdConfiguration("V1");
		}

        public nuint GetProtocol()
        {
            return (nuint)Protocols.T1;
        }


        public pcscWrapperuSD(microSdConfiguration c)
		{
			myLogger = new pcscLogging();
			myConfig = c;
		}

        bool IpcscWrapper.SupportsExtendedLength()
        {
            return false;
        }

        /// <summary>
        /// One context handle and one card handle are shared by every caller; ListReaders, Connect,
        /// Disconnect and getReaderState compare against these values.
        /// </summary>
        private const uint myContextHandle = 0x1;
		private const uint myCardHandle = 0x2;
		private const string fdata = "_tcos01.dat";
		private const string fstatus = "_tcos00.dat";

		/// <summary>
		/// The drive's root name with the file name appended; empty while no drive is located.
		/// StatusFile below follows the same rule.
		/// </summary>
		private string DataFile { get {
				if (myDrive != null)
					return myDrive.Name + fdata;
				else
					return "";
				}
		}

		private string StatusFile
		{
			get
			{
                if (myDrive != null)
                    return myDrive.Name + fstatus;
                else
                    return "";
            }
		}

		public void ReaderPoll(nuint hCard)
		{
		}

        /// <summary>
        /// A drive qualifies only if both files sit in its root and each can be opened for writing;
        /// the data file stays open while the status file is checked. Exceptions from listing or
        /// opening propagate, and locateCard and updateCard catch them.
        /// </summary>
        private bool containsFiles(DriveInfo d)
        {
            string[] files = Directory.GetFiles(d.Name);
            foreach (string s in files)
            {
                if (s.Contains(d.Name + fdata))
                {
                    myLogger.Log("Data file found !", LogLevel.Debug);
                    using FileStream fs = File.OpenWrite(d.Name + fdata);
                    if (fs != null)
                    {
                        myLogger.Log("Data file open write succesful!", LogLevel.Debug);
                        foreach (string f in files)
                        {
                            if (f.Contains(d.Name + fstatus))
                            {
                                myLogger.Log("Status file found !", LogLevel.Debug);
                                FileStream fsStatus;
                                fsStatus = File.OpenWrite(d.Name + fstatus);
                                if (fsStatus != null)
                                {
                                    myLogger.Log("Status file open write succesful!", LogLevel.Debug);
                                    fsStatus.Close();
                                    fs.Close();
                                    return true;
                                }
                            }
                        }
                        fs.Close();
                    }
                }
            }
                return false;
            
        }

		/// <summary>
		/// Clears myDrive first, so a failed scan leaves no drive cached; the first drive that is
		/// removable, FAT or FAT32, labelled SD_TCOS (case-insensitive) and holding both files
		/// wins. An exception on one drive, such as reading the format of a drive that is not
		/// ready, only skips that drive.
		/// </summary>
		private bool locateCard()
		{
            lock(thisLock)
            {
                myDrive = null;
                DriveInfo[] drives = DriveInfo.GetDrives();
                foreach (DriveInfo d in drives)
                {
                    try
                    {
                        if (d.DriveType == DriveType.Removable)
                        {
                            if (d.DriveFormat.ToUpper() == "FAT32" || d.DriveFormat.ToUpper() == "FAT")
                            {
                                if (d.VolumeLabel.ToUpper() == "SD_TCOS")
                                {
                                    myLogger.Log("Removable SD_TCOS found!", LogLevel.Debug);
                                    if (containsFiles(d))
                                    {
                                        myLogger.Log("Containing files success!", LogLevel.Debug);
                                        myDrive = d;
                                        return true;
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception) { }
                }
                myLogger.Log("No compatible drive found!", LogLevel.Debug);
                return false;
            }
		}

		/// <summary>
		/// Every exchange with the card moves exactly one 512-byte block.
		/// </summary>
		private const int BLOCK_SIZE = 0x200;

		/// <summary>
		/// Pads 1 to 512 bytes with zeros to a full block and overwrites the start of the existing
		/// file (FileMode.Open never creates it). For example, the 4-byte block from Connect
		/// becomes 4 bytes plus 508 zeros. Null or out-of-range data returns SCARD_E_INVALID_HANDLE
		/// without touching the file; IO exceptions are not caught here.
		/// </summary>
		private uint writeBlock(string sFile, byte[] bData)
		{
			byte[] bBlock = new byte[BLOCK_SIZE];
			uint res = (uint)Return_Codes.SCARD_S_SUCCESS;

			if (bData == null)
			{
				myLogger.Log("Write block failed: No data", LogLevel.Debug);
				res = (uint)Return_Codes.SCARD_E_INVALID_HANDLE; // no data here
			}
			else if (bData.Length < 1 || bData.Length > BLOCK_SIZE)
			{
				myLogger.Log("Write block failed: data öen invalid", LogLevel.Debug);
				res = (uint)Return_Codes.SCARD_E_INVALID_HANDLE; 
			}
			else 
			{
				myLogger.Log("Now i'm writing", LogLevel.Debug);
				Array.Copy(bData, bBlock, bData.Length);
                using FileStream fs = new FileStream(sFile, FileMode.Open, FileAccess.Write, FileShare.Write, BLOCK_SIZE, (FileOptions)0x20000000 | FileOptions.WriteThrough);
                fs.Write(bBlock, 0, bBlock.Length);
				fs.Flush();
				fs.Close();
			}
			return res;
		}

		/// <summary>
		/// Returns a 1024-byte array whose first 512 bytes come from the start of the file. Any
		/// exception is logged and turned into null, which both callers treat as failure.
		/// </summary>
		private byte[] readBlock(string sFile)
		{
			try
			{
                using FileStream fs = new FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read, BLOCK_SIZE, (FileOptions)0x20000000 | FileOptions.WriteThrough);
                myLogger.Log("Now i'm reading", LogLevel.Debug);
                if(fs != null)
                    myLogger.Log("Can read: " + fs.CanRead.ToString(), LogLevel.Debug);
				byte[] bBlock = new byte[BLOCK_SIZE*2];
				fs.Read(bBlock, 0, BLOCK_SIZE);
                myLogger.Log("Position: " + fs.Position.ToString(), LogLevel.Debug);
                fs.Close();
				return bBlock;
			
			}
			catch (Exception e)
			{
				myLogger.Log("Read block failed: " + e.Message, LogLevel.Error);
			}
			return null;
		}

        /// <summary>
        /// Echoes the context handle back without checking it or hCard.
        /// </summary>
        public nuint IsValidContext(nuint hContext, nuint hCard)
        {
            return hContext;
        }

        /// <summary>
        /// Polls up to StatusRetries times, sleeping before each read. Status byte 0x01 means busy,
        /// 0x02 success, and anything else fails at once. With 3 retries, the sequence 01,01,02
        /// succeeds on the third read, while 01,01,01 ends in an internal error. Zero retries fail
        /// immediately.
        /// </summary>
        private uint cardResponse()
		{
			for (int i = 0; i < myConfig.StatusRetries; i++)
			{
				myLogger.Log("Step " + i.ToString(), LogLevel.Debug);
				Thread.Sleep(myConfig.StatusSleepingTime);
				byte[]  bTemp = readBlock(StatusFile);
				if (bTemp == null)
				{
					myLogger.Log("cardresponse failed: read block no result", LogLevel.Debug);
					return (uint)Return_Codes.SCARD_F_INTERNAL_ERROR;
				}
				myLogger.Log("bTemp.len:" + bTemp.Length.ToString() + ", bTemp[0]: " + bTemp[0].ToString() + ", bTemp[1]: " + bTemp[1].ToString(), LogLevel.Debug);
				if (bTemp[0] == 0x01) // still busy
					continue;
				if (bTemp[0] != 0x02) // no success
					return (uint)Return_Codes.SCARD_F_INTERNAL_ERROR;
                
                return (uint)Return_Codes.SCARD_S_SUCCESS; //success!
            }
            myLogger.Log("cardresponse failed", LogLevel.Debug);
            return (uint)Return_Codes.SCARD_F_INTERNAL_ERROR;
		}

        /// <summary>
        /// Reuses the cached drive when it still holds both writable files and otherwise falls back
        /// to a full rescan; only the rescan takes the lock.
        /// </summary>
        bool updateCard()
        {
                if (myDrive == null)
                    return locateCard();
                else
                {
                    // A drive that was removed throws here; it is searched for again like a drive without its files.
                    try
                    {
                        if(containsFiles(myDrive))
                            return true;
                    }
                    catch (Exception) { }
                    return locateCard();
                } 
        }



		/// <summary>
		/// Replaces the configuration and searches for the drive right away.
		/// </summary>
		public void Init(microSdConfiguration c)
		{
			myConfig = c;
			bCardV1Present = locateCard();
		}

		//IpcscWrapper related:
		public nuint EstablishContext()
		{
            return myContextHandle;
		}

		/// <summary>
		/// Clearing the flag lets watchReaders block again after an earlier ReleaseContext; the
		/// parameterless overload leaves it as it is.
		/// </summary>
		public nuint EstablishContext(nuint Scope)
		{
			bCancelling = false;
            return myContextHandle;
		}



		/// <summary>
		/// The handle is not checked; a waiting watchReaders sees the flag on its next 100 ms pass
		/// and returns null.
		/// </summary>
		public nuint ReleaseContext(nuint hContext)
		{
			bCancelling = true;
			return (uint)Return_Codes.SCARD_S_SUCCESS;
		}

		/// <summary>
		/// Only the fixed context handle gets the single configured reader name; any other handle
		/// gets null.
		/// </summary>
		public string[] ListReaders(nuint hContext)
		{
			if (hContext == myContextHandle)
			{
				string[] sReaders = new string[1];
				sReaders[0] = myConfig.MyName;
				return sReaders;
			}
			else
				return null;
		}

        /// <summary>
        /// Matches with a case-sensitive ordinal Equals against the configured name.
        /// </summary>
        public bool ReaderExists(nuint hContext, string ReaderName)
        {
            myLogger.LogSep("Entering ...", LogLevel.Debug);
            myLogger.LogAsHex("Context : ", hContext, LogLevel.Debug);
            myLogger.Log("Reader: " + ReaderName, LogLevel.Debug);

            string[] sReaders = ListReaders(hContext);
            bool result = false;
            if (sReaders != null)
            {
                foreach (string s in sReaders)
                {
                    if (s.Equals(ReaderName))
                    {
                        result = true;
                        break;
                    }
                }
            }

            myLogger.Log("Reader Found: ", result.ToString(), LogLevel.Debug);
            return result;
        }


        /// <summary>
        /// Context and reader name are ignored; each call may trigger a drive rescan, as in
        /// ReaderValidCard.
        /// </summary>
        public bool ReaderEmpty(nuint hContext, string sReader)
		{
				return !updateCard();
		}

        public bool ReaderValidCard(nuint hContext, string sReader)
        {
                return updateCard();
        }


        /// <summary>
        /// Blocks until the card state flips and returns one change entry, or returns null when
        /// cancelled.
        /// </summary>
        public readerChange[] watchReaders(nuint hContext)
		{
				readerChange[] r = new readerChange[1];
				r[0] = new readerChange();

				r[0].Reader = myConfig.MyName;
				r[0].OldState = (uint)(SCARD_STATE.CHANGED | SCARD_STATE.PRESENT | SCARD_STATE.INUSE);
				r[0].NewState = (uint)(SCARD_STATE.EMPTY);
				if (updateCard())  //if there is a  card - check until it is disconnected
				{
					while (!bCancelling)
					{
						// While present, only file existence is polled, not label or writability,
						// so removal is reported when either file vanishes.
						if (File.Exists(DataFile) == false || File.Exists(StatusFile) == false)
						{
							r[0].OldState = (uint)(SCARD_STATE.CHANGED | SCARD_STATE.PRESENT | SCARD_STATE.INUSE);
							r[0].NewState = (uint)(SCARD_STATE.EMPTY);
							return r;
						}
						else
							Thread.Sleep(100);
					}
				}
				else // if there is no card - check until there is one
				{
					while (!bCancelling)
					{
						// Each pass rescans all drives under the lock, so arrival also needs the
						// label and both writable files.
						if (locateCard())
						{
							r[0].OldState = (uint)(SCARD_STATE.EMPTY);
							r[0].NewState = (uint)(SCARD_STATE.CHANGED | SCARD_STATE.PRESENT | SCARD_STATE.INUSE);
							return r;
						}
						else
							Thread.Sleep(100);
					}
				}

				return null;
        }

		public object getReaderState(nuint hContext, string sReader)
		{
            // A 64-bit runtime outside Windows (pcsc-lite) needs the 64-bit reader-state layout,
            // and everything else gets the 32-bit one. When the context or name does not match, an empty structure is
            // returned, not null.
            if (!OperatingSystem.IsWindows() && HelperClass.Is64BitRuntime())
            {
                READERSTATE64 r = new READERSTATE64();
                if (hContext == myContextHandle && sReader == myConfig.MyName)
                {
                    // A located card reports CHANGED|PRESENT|INUSE in both state fields, otherwise
                    // EMPTY; the ATR and its length come from the configuration.
                    r.dwCurrentState = r.dwEventState = (uint)(updateCard() ? SCARD_STATE.CHANGED | SCARD_STATE.PRESENT | SCARD_STATE.INUSE : SCARD_STATE.EMPTY);
                    r.szReader = myConfig.MyName;
                    r.rgbAtr = myConfig.MyATR;
                    r.cbAtr = (uint)r.rgbAtr.Length;
                    return r;
                }
                else
                    return r;
            } else
            {
                READERSTATE32 r = new READERSTATE32();
                if (hContext == myContextHandle && sReader == myConfig.MyName)
                {
                    uint myState = (uint)(updateCard() ? SCARD_STATE.CHANGED | SCARD_STATE.PRESENT | SCARD_STATE.INUSE : SCARD_STATE.EMPTY);
                    r.dwEventState = myState;
                    r.dwCurrentState = myState;
                    
                    r.szReader = myConfig.MyName;
                    r.rgbAtr = myConfig.MyATR;
                    r.cbAtr = (uint)r.rgbAtr.Length;
                    return r;
                }
                else
                    return r;
            }
		}

        /// <summary>
        /// Error codes share the return value with the card handle, so callers tell them apart by
        /// value. On success, a block with 0x01 at index 3 goes to the status file before handle 2
        /// is returned; the result of that write is ignored.
        /// </summary>
        public nuint Connect(nuint hContext, string sReader)
		{
			if (hContext == myContextHandle && sReader == myConfig.MyName)
			{

                if (updateCard())
                {
                    byte[] bTemp = new byte[4];
                    bTemp[3] = 0x01;
                    writeBlock(StatusFile, bTemp);
                    return myCardHandle;
                }
                else
                    return (uint)Return_Codes.SCARD_E_NO_SMARTCARD;
			}
			else
				return (uint)Return_Codes.SCARD_E_UNKNOWN_READER;
		}

        /// <summary>
        /// Share mode is ignored and dwProtocol is left unchanged.
        /// </summary>
        public nuint Connect(nuint hContext, string sReader, nuint dwShareMode, ref nuint dwProtocol)
        {
            return Connect(hContext, sReader);
        }


        /// <summary>
        /// Only the fixed card handle is accepted; the disposition is ignored and nothing is
        /// written to the files.
        /// </summary>
        public nuint Disconnect(nuint hCard, nuint dwDisposition)
        {
			if (hCard == myCardHandle)
			{
				return (uint)Return_Codes.SCARD_S_SUCCESS;
			}
			else
				return (uint)Return_Codes.SCARD_E_UNKNOWN_CARD;
		}


        /// <summary>
        /// Transactions are not tracked; both calls report success for any handle.
        /// </summary>
        public nuint BeginTransAction(nuint hCard)
		{
			return (uint)Return_Codes.SCARD_S_SUCCESS;
		}

		public nuint EndTransAction(nuint hCard, nuint dwDisposition)
		{
			return (uint)Return_Codes.SCARD_S_SUCCESS;
		}


        public TerminalFeatures getTerminalFeatures(nuint hCard)
        {
            return null;
        }


        /// <summary>
        /// Returns null when no card is found, when the command or response size is out of range,
        /// or when the block read fails. If the write or the status poll fails, it logs the error
        /// code and still returns null.
        /// </summary>
        public byte[] Transmit(nuint hCard, byte[] Command, nuint dwProtocol)
		{
                myLogger.LogSep("Entering ...", LogLevel.Debug);
                myLogger.LogAsHex("CardHandle : ", hCard, LogLevel.Debug);
                myLogger.Log("Data : ", Command, LogLevel.Debug);
                myLogger.LogAPDU(Command, true);

                byte[] bRes = null;
                if (!updateCard())
                    return null;
                // The command plus its two-byte header must fit in one block, so 1 to 510 bytes.
                if (Command.Length > BLOCK_SIZE - 2 || Command.Length < 1)
                    return null;

                byte[] bTemp = new byte[BLOCK_SIZE];
                // The header is the big-endian total length including itself: a 5-byte APDU gives
                // length 7, so bytes 0 and 1 are 0x00 and 0x07, then the command, then zeros.
                bTemp[0] = HelperClass.HiByte(Command.Length + 2);
                bTemp[1] = HelperClass.LoByte(Command.Length + 2);
                Array.Copy(Command, 0, bTemp, 2, Command.Length);
                uint ret = (uint)Return_Codes.SCARD_F_COMM_ERROR;

                myLogger.Log("Transmit[0] -> write", LogLevel.Debug);
                if (writeBlock(DataFile, bTemp) == (uint)Return_Codes.SCARD_S_SUCCESS)
                {

                    myLogger.Log("Transmit[1] -> response", LogLevel.Debug);
                    ret = cardResponse();
                }

                if (ret == (uint)Return_Codes.SCARD_S_SUCCESS)
                {

                    myLogger.Log("Transmit[2] -> read", LogLevel.Debug);
                    bTemp = readBlock(DataFile);
                    if (bTemp == null)
                        return null;
					// The response length is the header value minus the header itself: a header of
					// 0x00 0x04 yields a 2-byte response.
					bRes = new byte[(bTemp[0] << 8) + bTemp[1] - 2];
                    // Anything shorter than a two-byte status word or longer than one block's
                    // payload is rejected.
                    if (bRes.Length < 2 || bRes.Length > BLOCK_SIZE - 2)
                        return null;
                    Array.Copy(bTemp, 2, bRes, 0, bRes.Length);
                }

                myLogger.LogAPDU(bRes, false);
                myLogger.LogResult(ReturnValues.UIntRet(ret));
                return bRes;
		}


		/// <summary>
		/// Control codes are not supported; every call returns null.
		/// </summary>
		public byte[] SCardControl(nuint hCard, nuint CTLCODE, byte[] Command, nuint CommandLength)
		{

			return null;
		}
    }
}
