using System;

namespace libPCSC.pcscWrapper
{
    /// <summary>
    /// This is just a configuration capsule, that controls the behaviour of how the micro SD card driver communicates 
    /// with the terminal. While microSdConfigurationMS tweaks the behaviour for memory stick cr
    /// This configuration is known to have worked under Windows, with a plain PCSCWrapper one and with the PCSC wrapper using DLLMap
    /// to be found in SCT Manger.
    /// 
    /// This Version simply reflects the behaviour of the V1.4.0 version and earlier versions, there are no major differences
    /// to for example Version 1.7.0.1
    /// </summary>
    public class microSdConfiguration
    {
        private string myName;
        /// <summary>
        /// Polling waits 25 ms before each status check and tries 300 times, about 7.5 s in total
        /// before giving up on the card.
        /// </summary>
        private int statusSleepingTime = 25;
        private int statusRetries = 300;
        /// <summary>
        /// The expected answer-to-reset of the supported card. It is compared with the ATR the
        /// reader reports, and MyATR returns this same array, so changes made through the getter
        /// affect later comparisons.
        /// </summary>
        private byte[] myATR = new byte[] { 0x3B, 0xBF, 0xB6, 0x00, 0x81, 0x31, 0xFE, 0x5D, 0x00, 0x64, 0x04, 0x28, 0x03, 0x02, 0x31, 0xC0, 0x73, 0xF7, 0x01, 0xD0, 0x00, 0x90, 0x00, 0x67 };

        /// <summary>
        /// Constructor: Call this to initialize the configuration with a name.
        /// Note whatever you enter here, will be exactly the name of the cardreader in the microSdCardReader class - so make sure, you use
        /// a name, that the OS won't mix up with other readers (Windows should be fine!) 
        /// Also make sure to use a unique name, as this class relies, that tha name is unique to find the card reader responsible within the list given by theOS from the PCSC driver!
        /// </summary>
        /// <returns></returns>
        public microSdConfiguration(string Version)
        {
            // The name built here must exactly equal the reader name the operating system lists,
            // because ReaderExists uses an exact string match.
            myName = "Pritazo DIRECT microSD " + Version + " CardReader";
        }

        /// <summary>
        /// Getter for the Cardreader Name / reader supported
        /// </summary>
        public string MyName { get => myName; }
        /// <summary>
        /// replaces the name with version - this is required to present an accurate name of the cardreader - this is how the names in Windows Share, CT ManagerEx etc will show up.
        /// As this is critical to performance of microSdCardReader, this step may not be skipped nor be performed later on.
        /// </summary>
        /// <param name="Version"></param>
        /// <returns></returns>
        public void ReplaceVersion(string Version)
        {
            // The constructor text contains no "%%%", so this only changes a name whose version
            // text includes that marker.
            myName = myName.Replace("%%%", Version);
        }

        /// <summary>
        /// simple ATR byte array to identify the connected card to the CT Manager, that should match with a supported card set
        /// </summary>
        public byte[] MyATR { get => myATR; }
        /// <summary>
        /// this the sleeping time, that is taken before each card status poll is performed by the microSdCardreader. If the current test environment does not deliver
        /// the expected card status, you can increment this value to give the card status more time in a readerPoll situation.
        /// </summary>
        public int StatusSleepingTime { get => statusSleepingTime; }
        /// <summary>
        /// Similar to StatusSleepingTime, the retries for the status polling. In special test setups, you way raise this number, to help the cardreader
        /// wait for a card to appear. You may otherwise at run time, may check variable microSdCardReader.statusTries to see how many tries has been used
        /// to detect a card in the environment - this cold help you to tweak this configuration.
        /// As microSdCardReader depends on this setting, any klung change within this class may lead to a refusal of microSdCardReader to function properly.
        /// uility microSdTest can help you to test the environment.
        /// </summary>
        public int StatusRetries { get => statusRetries; }


    }
}
