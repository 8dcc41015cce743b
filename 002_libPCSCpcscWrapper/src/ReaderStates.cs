using System;
using System.Runtime.InteropServices;

namespace libPCSC
{
    /// <summary>
    /// SCARD_READERSTATE where DWORD is 32 bits: Windows, and pcsc-lite on 32-bit systems.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct READERSTATE32
    {
        public string szReader;
        public IntPtr pvUserData;
        public uint dwCurrentState;
        public uint dwEventState;
        public uint cbAtr;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 36)]
        public byte[] rgbAtr;
    }

    /// <summary>
    /// SCARD_READERSTATE of pcsc-lite on 64-bit systems, where DWORD is 64 bits: 80 bytes, the ATR at offset 40.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct READERSTATE64
    {
        public string szReader;
        public IntPtr pvUserData;
        public ulong dwCurrentState;
        public ulong dwEventState;
        public ulong cbAtr;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 36)]
        public byte[] rgbAtr;
    }

    /// <summary>
    /// SCARD_IO_REQUEST as pcsc-lite has it: two native-size fields (pcsc-lite writes both back into the receive PCI).
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct SCARD_IO_REQUEST
    {
        public nuint dwProtocol;
        public nuint cbPciLength;

        public static SCARD_IO_REQUEST T0 => new SCARD_IO_REQUEST { dwProtocol = (nuint)Protocols.T0, cbPciLength = (nuint)Marshal.SizeOf<SCARD_IO_REQUEST>() };
        public static SCARD_IO_REQUEST T1 => new SCARD_IO_REQUEST { dwProtocol = (nuint)Protocols.T1, cbPciLength = (nuint)Marshal.SizeOf<SCARD_IO_REQUEST>() };
    }

    /// <summary>
    /// One reader's change as watchReaders reports it.
    /// </summary>
    public class readerChange
    {
        public const uint SCARD_STATE_PRESENT = 0x20;
        public const uint SCARD_STATE_MUTE = 0x200;
        public string Reader;
        public byte[] ATR;
        public uint OldState;
        public uint NewState;
    }

    /// <summary>
    /// A card put into or taken out of a reader.
    /// </summary>
    public class ReaderChangedArgs : EventArgs
    {
        public ReaderChangedArgs(string reader, bool cardRemoved)
        {
            Reader = reader;
            CardRemoved = cardRemoved;
        }

        public string Reader { get; }
        public bool CardRemoved { get; }
    }
}
