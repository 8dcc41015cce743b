/*
 * Declares the calls that both PC/SC transports offer, so callers can work with a card without
 * knowing whether it sits behind the PC/SC API or on a microSD drive. Handles and status codes are
 * native-size unsigned integers. Some methods, such as Disconnect and EndTransAction, hand back a
 * status code instead of throwing.
 */
using System;

namespace libPCSC
{
    /// <summary>
    /// The PC/SC transport a card sits on: pcscWrapperLocal (the PC/SC API) or pcscWrapperuSD (files on a microSD drive).
    /// </summary>
    public interface IpcscWrapper
    {
        bool IsRemotingClass { get; }
        nuint EstablishContext();
        nuint EstablishContext(nuint Scope);
        nuint IsValidContext(nuint hContext, nuint hCard);
        nuint ReleaseContext(nuint hContext);
        string[] ListReaders(nuint hContext);
        bool ReaderExists(nuint hContext, string ReaderName);
        /// <summary>
        /// Blocks until a reader changes, then returns an entry per reader with its old and new
        /// state; the tests show it returns null once its context is released.
        /// </summary>
        readerChange[] watchReaders(nuint hContext);
        object getReaderState(nuint hContext, string sReader);
        bool ReaderEmpty(nuint hContext, string sReader);
        nuint GetProtocol();
        bool ReaderValidCard(nuint hContext, string sReader);
        nuint Connect(nuint hContext, string sReader);
        /// <summary>
        /// dwProtocol goes in as the allowed protocols and comes back as the negotiated one; for
        /// the virtual card, Tx goes in and T1 comes out.
        /// </summary>
        nuint Connect(nuint hContext, string sReader, nuint dwShareMode, ref nuint dwProtocol);
        byte[] Transmit(nuint hCard, byte[] Command, nuint dwProtocol);
        void ReaderPoll(nuint hCard);
        nuint BeginTransAction(nuint hCard);
        nuint EndTransAction(nuint hCard, nuint dwDisposition);
        nuint Disconnect(nuint hCard, nuint dwDisposition);
        TerminalFeatures getTerminalFeatures(nuint hCard);
        byte[] SCardControl(nuint hCard, nuint CTLCODE, byte[] Command, nuint CommandLength);
        bool SupportsExtendedLength();
    }
}
