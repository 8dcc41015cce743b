using System;

namespace libPCSC
{
    /// <summary>
    /// PC/SC return codes the wrapper compares with (the same values in winscard and pcsc-lite).
    /// </summary>
    public enum PCSC_RETURN : uint
    {
        SCARD_S_SUCCESS = 0,
        SCARD_E_TIMEOUT = 0x8010000A,
        SCARD_E_NO_READERS_AVAILABLE = 0x8010002E
    }

    /// <summary>
    /// Return codes the microSD wrapper hands back in place of the PC/SC API's.
    /// </summary>
    public enum Return_Codes : uint
    {
        SCARD_S_SUCCESS = 0,
        SCARD_F_INTERNAL_ERROR = 0x80100001,
        SCARD_E_INVALID_HANDLE = 0x80100003,
        SCARD_E_UNKNOWN_READER = 0x80100009,
        SCARD_E_NO_SMARTCARD = 0x8010000C,
        SCARD_E_UNKNOWN_CARD = 0x8010000D,
        SCARD_F_COMM_ERROR = 0x80100013
    }

    /// <summary>
    /// Reader state flags of SCardGetStatusChange.
    /// </summary>
    [Flags]
    public enum SCARD_STATE : uint
    {
        CHANGED = 0x2,
        EMPTY = 0x10,
        PRESENT = 0x20,
        INUSE = 0x100
    }

    public enum Protocols { T0 = 1, T1 = 2, Tx = 3 }

    /// <summary>
    /// What a SELECT asks the card to answer with.
    /// </summary>
    public enum eFileInfo { None, FCP, FCI, AllInfos, Response, FileCharacteristics }

    /// <summary>
    /// Native return codes are DWORDs, which are 64 bits wide in pcsc-lite; the code is in the low 32 bits.
    /// </summary>
    public static class ReturnValues
    {
        public static bool IsRet(nuint ret, PCSC_RETURN expected)
        {
            return UIntRet(ret) == (uint)expected;
        }

        public static uint UIntRet(nuint ret)
        {
            return (uint)ret;
        }
    }

    public static class Globals
    {
        public static readonly nuint SCARD_INVALID_HANDLE = 0;
        public static readonly nuint SCARD_INFINITE = 0xFFFFFFFF;
    }

    public class pcscException : Exception
    {
        public pcscException(nuint returnCode) : base("PC/SC error 0x" + returnCode.ToString("X8"))
        {
        }
    }
}
