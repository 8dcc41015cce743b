/*
 * Exercises pcscWrapperLocal against a running pcscd with two virtual readers, one holding a TCOS
 * card and one empty. Each test instance opens a context in its constructor and releases it in
 * Dispose; tests that need more contexts open and release their own. The watch tests run
 * watchReaders on a task, give it time to take its snapshot, make one change and wait with a
 * timeout. For the insertion tests, starting and killing a separate VirtualCard process stand for
 * inserting and removing a card.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using libPCSC;
using libPCSC.pcscWrapper;
using Xunit;

// All tests share one pcscd and its readers.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace libPCSC.Tests
{
    /// <summary>
    /// pcscWrapperLocal against pcscd: run.sh has a virtual TCOS card in "Virtual PCD 00 00"; "Virtual PCD 00 01" is empty.
    /// </summary>
    public class pcscWrapperLocalTests : IDisposable
    {
        /// <summary>
        /// Reader names must match pcscd's exactly; a prefix such as "Virtual PCD" does not count
        /// as an existing reader.
        /// </summary>
        const string CardReader = "Virtual PCD 00 00";
        const string EmptyReader = "Virtual PCD 00 01";
        readonly pcscWrapperLocal wrapper = new pcscWrapperLocal();
        /// <summary>
        /// xUnit builds one instance per test, so each test gets a fresh context, released in
        /// Dispose.
        /// </summary>
        readonly nuint context;

        public pcscWrapperLocalTests()
        {
            context = wrapper.EstablishContext();
        }

        public void Dispose()
        {
            wrapper.ReleaseContext(context);
        }

        /// <summary>
        /// A second virtual card, in the empty reader, as a process of its own.
        /// </summary>
        static Process StartCard()
        {
            string dir = Environment.GetEnvironmentVariable("VCARD_DIR");
            return Process.Start(new ProcessStartInfo("dotnet", new[] { Path.Combine(dir, "bin/card/VirtualCard.dll"), Path.Combine(dir, "tcos.card"), "35964" })
            {
                RedirectStandardOutput = true
            });
        }

        /// <summary>
        /// The reader's entry of a watch that must end within 10 s after the change that act makes.
        /// </summary>
        readerChange WatchChange(string reader, Action act)
        {
            // The watch runs on a pool thread because watchReaders blocks until a reader's state
            // changes.
            Task<readerChange[]> watch = Task.Run(() => wrapper.watchReaders(context));
            // the watch takes its snapshot of the states before the change
            Thread.Sleep(500);
            act();
            // A watch that never returns fails here after 10 s instead of hanging the test run.
            Assert.True(watch.Wait(TimeSpan.FromSeconds(10)), "watchReaders did not return");
            // Single demands exactly one entry for the reader in the returned array.
            return watch.Result.Single(r => r.Reader == reader);
        }

        [Fact]
        public void ContextIsValidUntilReleased()
        {
            nuint hContext = wrapper.EstablishContext();
            Assert.NotEqual(Globals.SCARD_INVALID_HANDLE, hContext);
            // A valid context comes back as the handle itself, and a released one comes back as
            // SCARD_INVALID_HANDLE (0).
            Assert.Equal(hContext, wrapper.IsValidContext(hContext, 0));
            Assert.Equal((nuint)0, wrapper.ReleaseContext(hContext));
            Assert.Equal(Globals.SCARD_INVALID_HANDLE, wrapper.IsValidContext(hContext, 0));
            // After release, listing readers raises pcscException instead of returning an empty
            // list.
            Assert.Throws<pcscException>(() => wrapper.ListReaders(hContext));
        }

        [Fact]
        public void ListsTheVirtualReaders()
        {
            // The readers are expected in pcscd's order, with the card reader first.
            Assert.Equal(new[] { CardReader, EmptyReader }, wrapper.ListReaders(context));
            Assert.True(wrapper.ReaderExists(context, EmptyReader));
            Assert.False(wrapper.ReaderExists(context, "Virtual PCD"));
        }

        [Fact]
        public void ReaderStateShowsTheCardAndItsAtr()
        {
            Assert.True(wrapper.ReaderValidCard(context, CardReader));
            Assert.False(wrapper.ReaderEmpty(context, CardReader));
            // On this 64-bit pcsc-lite host, the object that getReaderState returns is a
            // READERSTATE64.
            READERSTATE64 state = (READERSTATE64)wrapper.getReaderState(context, CardReader);
            // rgbAtr is a fixed 36-byte buffer, so only its first cbAtr bytes form the ATR, and
            // they must equal MyATR of the V1 microSD configuration.
            Assert.Equal(new microSdConfiguration("V1").MyATR, state.rgbAtr.Take((int)state.cbAtr));
            Assert.True(wrapper.ReaderEmpty(context, EmptyReader));
            Assert.False(wrapper.ReaderValidCard(context, EmptyReader));
        }

        [Fact]
        public void UnknownReaderCountsAsEmpty()
        {
            // An unknown reader reports as empty instead of throwing.
            Assert.True(wrapper.ReaderEmpty(context, "No such reader"));
            Assert.False(wrapper.ReaderValidCard(context, "No such reader"));
        }

        [Fact]
        public void WatchReportsInsertionAndRemoval()
        {
            Process card = null;
            try
            {
                readerChange inserted = WatchChange(EmptyReader, () => card = StartCard());
                // Presence is tested through the 0x20 bit alone, since the state words carry other
                // flags as well.
                Assert.NotEqual(0u, inserted.NewState & readerChange.SCARD_STATE_PRESENT);
                Assert.Equal(0u, inserted.OldState & readerChange.SCARD_STATE_PRESENT);
                Assert.Equal(new microSdConfiguration("V1").MyATR, inserted.ATR);
                readerChange removed = WatchChange(EmptyReader, () => card.Kill());
                Assert.Equal(0u, removed.NewState & readerChange.SCARD_STATE_PRESENT);
            }
            finally
            {
                // If an assertion failed while the card was still running, the process is killed
                // here; WaitForExit then waits for it to end.
                if (card != null && !card.HasExited)
                    card.Kill();
                card?.WaitForExit();
            }
        }

        [Fact]
        public void ReleaseContextEndsAWatch()
        {
            nuint hContext = wrapper.EstablishContext();
            Task<readerChange[]> watch = Task.Run(() => wrapper.watchReaders(hContext));
            Thread.Sleep(500);
            // Releasing the context from another thread makes the blocked watch return null
            // instead of an array.
            wrapper.ReleaseContext(hContext);
            Assert.True(watch.Wait(TimeSpan.FromSeconds(5)));
            Assert.Null(watch.Result);
        }

        [Fact]
        public void ConnectsAndExchangesApdus()
        {
            nuint hCard = wrapper.Connect(context, CardReader);
            try
            {
                // GetProtocol takes no handle; after this Connect it gives T1 for the virtual
                // card.
                Assert.Equal((nuint)Protocols.T1, wrapper.GetProtocol());
                // SELECT EF.GDO 2F02 in the MF, then READ BINARY
                Assert.Equal(new byte[] { 0x90, 0x00 }, wrapper.Transmit(hCard, new byte[] { 0x00, 0xA4, 0x02, 0x0C, 0x02, 0x2F, 0x02 }, wrapper.GetProtocol()));
                // The 12 bytes requested are tag 5A and length 0A followed by the ten-byte card
                // number, then status 9000.
                Assert.Equal("5A0A89490123456789012345" + "9000", Convert.ToHexString(wrapper.Transmit(hCard, new byte[] { 0x00, 0xB0, 0x00, 0x00, 0x0C }, wrapper.GetProtocol())));
                // Passing protocol 0 instead of the connection's protocol makes Transmit throw.
                Assert.Throws<pcscException>(() => wrapper.Transmit(hCard, new byte[] { 0x00, 0xB0, 0x00, 0x00, 0x0C }, 0));
            }
            finally
            {
                wrapper.Disconnect(hCard, 0);
            }
        }

        [Fact]
        public void ConnectWithAShareModeReportsTheNegotiatedProtocol()
        {
            nuint protocol = (nuint)Protocols.Tx;
            // Share mode 2 is passed as it stands, and the protocol goes in as Tx (value 3, T0 or
            // T1); the ref argument receives the one negotiated.
            nuint hCard = wrapper.Connect(context, CardReader, 2, ref protocol);
            wrapper.Disconnect(hCard, 0);
            Assert.Equal((nuint)Protocols.T1, protocol);
        }

        [Fact]
        public void ConnectFailsWithoutACard()
        {
            Assert.Throws<pcscException>(() => wrapper.Connect(context, EmptyReader));
            Assert.Throws<pcscException>(() => wrapper.Connect(context, "No such reader"));
        }

        [Fact]
        public void ProtocolSetBeforeConnectIsUsed()
        {
            // SetProtocol is called on the type, not on an instance, and the finally block puts
            // back Tx so the tests after this one still connect.
            pcscWrapperLocal.SetProtocol(Protocols.T0);
            try
            {
                // the card speaks T=1 only
                Assert.Throws<pcscException>(() => wrapper.Connect(context, CardReader));
            }
            finally
            {
                pcscWrapperLocal.SetProtocol(Protocols.Tx);
            }
        }

        [Fact]
        public void TransactionKeepsOtherConnectionsOut()
        {
            nuint hCard = wrapper.Connect(context, CardReader);
            pcscWrapperLocal other = new pcscWrapperLocal();
            nuint otherContext = other.EstablishContext();
            // A second wrapper with its own context and connection acts as another application on
            // the same card.
            nuint otherCard = other.Connect(otherContext, CardReader);
            try
            {
                Assert.Equal((nuint)0, wrapper.BeginTransAction(hCard));
                Task<nuint> otherBegin = Task.Run(() => other.BeginTransAction(otherCard));
                // While the first transaction is open, the second BeginTransAction blocks; 500 ms
                // without a return counts as being kept out.
                Assert.False(otherBegin.Wait(500));
                Assert.Equal((nuint)0, wrapper.EndTransAction(hCard, 0));
                // Ending the first transaction lets the waiting one through within 5 s.
                Assert.True(otherBegin.Wait(TimeSpan.FromSeconds(5)));
                Assert.Equal((nuint)0, other.EndTransAction(otherCard, 0));
            }
            finally
            {
                // The other connection and its context are cleaned up first, then this test's card
                // handle; the shared context is released in Dispose.
                other.Disconnect(otherCard, 0);
                other.ReleaseContext(otherContext);
                wrapper.Disconnect(hCard, 0);
            }
        }

        [Fact]
        public void TransactionOnAnInvalidHandleFails()
        {
            // On an unknown handle, BeginTransAction throws while EndTransAction only returns a
            // non-zero code.
            Assert.Throws<pcscException>(() => wrapper.BeginTransAction(12345));
            Assert.NotEqual((nuint)0, wrapper.EndTransAction(12345, 0));
        }

        [Fact]
        public void DisconnectEndsTheConnection()
        {
            nuint hCard = wrapper.Connect(context, CardReader);
            Assert.Equal((nuint)0, wrapper.Disconnect(hCard, 0));
            // Any APDU fails once the handle is disconnected, and a second Disconnect of the same
            // handle returns a non-zero code.
            Assert.Throws<pcscException>(() => wrapper.Transmit(hCard, new byte[] { 0x00, 0xA4, 0x00, 0x0C }, wrapper.GetProtocol()));
            Assert.NotEqual((nuint)0, wrapper.Disconnect(hCard, 0));
        }

        [Fact]
        public void ReaderWithoutPinPadHasNoTerminalFeatures()
        {
            nuint hCard = wrapper.Connect(context, CardReader);
            try
            {
                // The virtual reader reports no features, so the dictionary is empty.
                Assert.Empty(wrapper.getTerminalFeatures(hCard).Features);
                // CTL_CODE(49, 3400, 0, 0) gives 0x42000D48 (0x42000000 + 3400) off Windows and
                // 0x313520 ((49 << 16) | (3400 << 2)) on Windows; SCardControl answers null
                // instead of throwing.
                Assert.Null(wrapper.SCardControl(hCard, HelperClass.CTL_CODE(49, 3400, 0, 0), null, 0));
            }
            finally
            {
                wrapper.Disconnect(hCard, 0);
            }
        }
    }
}
