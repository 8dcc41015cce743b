/*
 * Tests pcscWrapperuSD without a microSD card drive being present. The wrapper answers for one
 * reader whose name carries the configuration version, and it returns Return_Codes values instead
 * of throwing. One test uses reflection to set the private myDrive field to a temporary folder, so
 * the card-present path and card removal can be checked.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using libPCSC;
using libPCSC.pcscWrapper;
using Xunit;

namespace libPCSC.Tests
{
    /// <summary>
    /// pcscWrapperuSD with microSdConfiguration. Its card is a removable FAT drive labelled SD_TCOS; on Linux a drive's
    /// label reads as its mount path, so no drive qualifies and the tests run the wrapper's paths without a card.
    /// </summary>
    public class pcscWrapperuSDTests
    {
        /// <summary>
        /// The reader name carries the configuration version, V1 for a wrapper built without a
        /// configuration.
        /// </summary>
        const string Reader = "Pritazo DIRECT microSD V1 CardReader";
        readonly pcscWrapperuSD wrapper = new pcscWrapperuSD();

        [Fact]
        public void ListsTheConfiguredReaderForItsContext()
        {
            nuint context = wrapper.EstablishContext();
            Assert.Equal(new[] { Reader }, wrapper.ListReaders(context));
            Assert.True(wrapper.ReaderExists(context, Reader));
            // Only the context the wrapper handed out is known; context + 1 gets null instead of
            // an empty array, and the reader counts as missing.
            Assert.Null(wrapper.ListReaders(context + 1));
            Assert.False(wrapper.ReaderExists(context + 1, Reader));
        }

        [Fact]
        public void ConfigurationVersionNamesTheReader()
        {
            // The version given to the constructor is replaced before the wrapper is built, so
            // only V2 appears in the reader name.
            microSdConfiguration config = new microSdConfiguration("%%%");
            config.ReplaceVersion("V2");
            pcscWrapperuSD wrapper = new pcscWrapperuSD(config);
            Assert.Equal(new[] { "Pritazo DIRECT microSD V2 CardReader" }, wrapper.ListReaders(wrapper.EstablishContext()));
        }

        [Fact]
        public void WithoutTheDriveTheReaderIsEmpty()
        {
            nuint context = wrapper.EstablishContext();
            wrapper.Init(new microSdConfiguration("V1"));
            // Init with V1 finds no qualifying drive here, so bCardV1Present is false.
            Assert.False(wrapper.bCardV1Present);
            Assert.True(wrapper.ReaderEmpty(context, Reader));
            Assert.False(wrapper.ReaderValidCard(context, Reader));
            READERSTATE64 state = (READERSTATE64)wrapper.getReaderState(context, Reader);
            // Without a card the event state is exactly EMPTY (0x10) with no PRESENT bit, yet
            // rgbAtr still holds the configured ATR.
            Assert.Equal((ulong)SCARD_STATE.EMPTY, state.dwEventState);
            Assert.Equal(new microSdConfiguration("V1").MyATR, state.rgbAtr);
        }

        [Fact]
        public void ACardRemovedAfterItWasFoundReadsAsEmpty()
        {
            // a folder with the card's two files stands for the drive that was found before
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N")) + "/";
            System.IO.Directory.CreateDirectory(folder);
            // Two zero-filled 512-byte files under the card's file names.
            System.IO.File.WriteAllBytes(folder + "_tcos01.dat", new byte[512]);
            System.IO.File.WriteAllBytes(folder + "_tcos00.dat", new byte[512]);
            // myDrive is private, so reflection sets it; if the name does not match the field
            // exactly, GetField returns null and SetValue throws.
            typeof(pcscWrapperuSD).GetField("myDrive", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .SetValue(wrapper, new System.IO.DriveInfo(folder));
            nuint context = wrapper.EstablishContext();
            Assert.True(wrapper.ReaderValidCard(context, Reader));
            System.IO.Directory.Delete(folder, true);
            // Deleting the folder counts as taking the card out: the wrapper now reports the
            // reader empty.
            Assert.True(wrapper.ReaderEmpty(context, Reader));
            // Connect returns the error code in place of a handle instead of throwing, so callers
            // compare the result with Return_Codes.
            Assert.Equal((nuint)(uint)Return_Codes.SCARD_E_NO_SMARTCARD, wrapper.Connect(context, Reader));
        }

        [Fact]
        public void ConnectNeedsTheReaderAndACard()
        {
            nuint context = wrapper.EstablishContext();
            Assert.Equal((nuint)(uint)Return_Codes.SCARD_E_NO_SMARTCARD, wrapper.Connect(context, Reader));
            Assert.Equal((nuint)(uint)Return_Codes.SCARD_E_UNKNOWN_READER, wrapper.Connect(context, "Virtual PCD 00 00"));
            // With no card connected, Transmit returns null instead of an answer.
            Assert.Null(wrapper.Transmit(2, new byte[] { 0x00, 0xA4, 0x00, 0x0C }, wrapper.GetProtocol()));
        }

        [Fact]
        public void DisconnectKnowsOnlyItsCardHandle()
        {
            // Handle 2 disconnects with 0 even though no connection was made, while handle 3 gives
            // SCARD_E_UNKNOWN_CARD.
            Assert.Equal((nuint)0, wrapper.Disconnect(2, 0));
            Assert.Equal((nuint)(uint)Return_Codes.SCARD_E_UNKNOWN_CARD, wrapper.Disconnect(3, 0));
        }

        [Fact]
        public void WatchWaitsForACardUntilReleased()
        {
            // EstablishContext is called with scope 0, and a watch on this context blocks because
            // no card appears.
            nuint context = wrapper.EstablishContext(0);
            Task<readerChange[]> watch = Task.Run(() => wrapper.watchReaders(context));
            // Not returning within 500 ms shows the watch is still waiting.
            Assert.False(watch.Wait(500));
            wrapper.ReleaseContext(context);
            Assert.True(watch.Wait(TimeSpan.FromSeconds(5)));
            // Releasing the context ends the watch with null, as pcscWrapperLocal does.
            Assert.Null(watch.Result);
        }
    }
}
