/*
 * Presents the reader list and the details of the card in the selected reader. ChangeReader passes
 * the chosen reader name to GlobalIni, then calls UpdateCardInfo. UpdateCardInfo reads the card
 * number, type, chip, ATR, memory figures and TCOS version inside one card transaction and copies
 * them to the bindable properties. Exceptions from either step reach ChangeReader, which writes
 * them to the console and still raises a change for every property.
 */
using CardManager.Classes;
using libSmartCard.UI;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CardManager.ViewModels
{
    public class MainPageViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Must be set before ChangeReader. A null here becomes an exception that ChangeReader
        /// catches and prints, but UpdateCardInfo called directly would throw.
        /// </summary>
        public Global GlobalIni;

        private List<ReaderListItem> readers;
        private List<ReaderListItem> emptyReaders;
        private ReaderListItem selectedReader;
        private string cardnumber;
        private string cardtype;
        private string chipType;
        private string aTR;
        private string freememory;
        private string cardmemory;
        private string tCOSVersion;

        public List<ReaderListItem> Readers
        {
            get => readers;
            set => SetProperty(ref readers, value);
        }

        public List<ReaderListItem> EmptyReaders
        {
            get => emptyReaders;
            set => SetProperty(ref emptyReaders, value);
        }
        public ReaderListItem SelectedReader
        {
            get => selectedReader;
            set => SetProperty(ref selectedReader, value);
        }
        public string Cardnumber
        {
            get => cardnumber;
            set => SetProperty(ref cardnumber, value);
        }
        public string Cardtype
        {
            get => cardtype;
            set => SetProperty(ref cardtype, value);
        }
        public string ChipType
        {
            get => chipType;
            set => SetProperty(ref chipType, value);
        }
        public string ATR
        {
            get => aTR;
            set => SetProperty(ref aTR, value);
        }
        public string Freememory
        {
            get => freememory;
            set => SetProperty(ref freememory, value);
        }
        public string Cardmemory
        {
            get => cardmemory;
            set => SetProperty(ref cardmemory, value);
        }
        public string TCOSVersion
        {
            get => tCOSVersion;
            set => SetProperty(ref tCOSVersion, value);
        }

        /// <summary>
        /// When no reader is selected, the card is left alone, but the all-property notice is still
        /// raised.
        /// </summary>
        public void ChangeReader()
        {

            try
            {
                if (SelectedReader != null)
                {
                    GlobalIni.ChangeReader(SelectedReader.ReaderName);
                    UpdateCardInfo();
                }
            }
            catch (Exception ex)
            {
                // The error is only logged. Properties keep their earlier values unless
                // UpdateCardInfo had already overwritten them in its finally block.
                Console.WriteLine("Exception: {0}", ex.Message);
            }
            // A null property name tells listeners that every property may have changed, so the
            // page reads them all again.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(null));
        }

        /// <summary>
        /// When MyCard is null, or its ATR matches the value tested below, nothing is assigned and
        /// the properties keep the previous card's values.
        /// </summary>
        public void UpdateCardInfo()
        {
            libSmartCard.SmartCard _scard = GlobalIni.MyCard;
            string cardnumber = null;
            string cardtype = null;
            string chiptype = null;
            string atr = null;
            string freememory = null;
            string cardmemory = null;
            string tCOSVersion = null;

            if (_scard != null)
            {
                // The ATR string is lower-cased before comparison, so the match ignores case. A
                // match skips every read.
                if (_scard.getATRAsString().ToString().ToLower() != "3b1096")
                {
                    try
                    {
                        _scard.BeginTransaction();
                        cardnumber = _scard.getCardNumber();
                        cardtype = _scard.getCardType();
                        chiptype = _scard.getChipType();
                        atr = _scard.getATRAsString();
                        // Memory figures are read only when the major version is above 2 and
                        // IsSignatureCard3 is false. For example, a card with major version 2
                        // shows "--" for both.
                        if ((_scard.getMajorVersion() > 2) && (_scard.IsSignatureCard3 == false))
                        {
                            freememory = _scard.getFreeMem().ToString() + " byte";
                            cardmemory = _scard.getMemSize().ToString() + " byte";
                        }
                        else
                        {
                            freememory = "--";
                            cardmemory = "--";
                        }
                        if (_scard.TCOS)
                        {
                            // The text is built as major + ".0" + minor. For example, major 3 and
                            // minor 2 give 3.02, but minor 12 gives 3.012.
                            tCOSVersion = _scard.getMajorVersion().ToString() + ".0" + _scard.getMinorVersion().ToString();
                        }
                        else
                        {
                            tCOSVersion = "--";
                        }
                        // These values are assigned here and again in finally. On success the
                        // second round raises no events, because the values are equal.
                        Cardnumber = cardnumber;
                        Cardtype = cardtype;
                        ChipType = chiptype;
                        ATR = atr;
                        Freememory = freememory;
                        Cardmemory = cardmemory;
                        TCOSVersion = tCOSVersion;
                    }
                    catch
                    {
                        // Rethrows the exception unchanged, after the finally block below has run.
                        throw;
                    }
                    finally
                    {
                        // Ends the transaction on every path, then publishes the locals. After a
                        // failure partway through, values read before it show up and the rest
                        // become null. For example, a throw in getChipType leaves the card number
                        // and type set, while the chip type, ATR, memory and version become null.
                        _scard.EndTransaction();
                        Cardnumber = cardnumber;
                        Cardtype = cardtype;
                        ChipType = chiptype;
                        ATR = atr;
                        Freememory = freememory;
                        Cardmemory = cardmemory;
                        TCOSVersion = tCOSVersion;
                    }
                }
            }
        }

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (Equals(storage, value))
                return false;

            storage = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            // When called with null, as ChangeReader does directly, this reports that all
            // properties have changed.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }
}
