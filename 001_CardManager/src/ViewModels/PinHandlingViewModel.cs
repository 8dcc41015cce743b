/*
 * Backs a screen for PIN and challenge-response key handling on a smart card, reading state from
 * the card held in GlobalIni. ChangePin and ChangeCrKey are called after a selection changes. They
 * clear the old state, read new status from the card, and then raise a change event with no
 * property name. That event makes bindings re-read every property, including the IsEnabled and
 * IsVisible getters, which are computed from PinStatus, SelectedPin, ResetByList and the version
 * flags. DoPinVerify checks a new PIN against the rules in PinVerifyRules and the selected PIN's
 * length limits.
 */
using CardManager.Classes;
using libSmartCard;
using libSmartCard.Types;
using libSmartCard.Utility;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;

namespace CardManager.ViewModels
{
    /// <summary>
    /// Shares its state through public fields, so GlobalIni must be set before any method that
    /// reads the card or its globals is called.
    /// </summary>
    public class PinHandlingViewModel : INotifyPropertyChanged
    {
        #region private
        /// <summary>
        /// Typed as object, so the list can hold entries of different types.
        /// </summary>
        private List<object> pinAndCrKeyInfos;
        private object selectedPinOrCrKey;
        private PinInfo selectedPin;
        private CRKeyInfo selectedCrKey;
        private PinStatus pinStatus;
        private KeyDRecord keyDRecord;
        private List<string> resetByList;
        #endregion

        #region public
        public Global GlobalIni;
        public DataSet PinVerifyRules;
        /// <summary>
        /// A plain field without its own notification. ChangePin resets it to false and sets it
        /// only for a PUK-type PIN; the refresh at the end of ChangePin publishes it.
        /// </summary>
        public bool PukFileExists;
        #endregion

        #region properties
        public List<object> PinAndCrKeyInfos
        {
            get => pinAndCrKeyInfos;
            set => SetProperty(ref pinAndCrKeyInfos, value);
        }

        public object SelectedPinOrCrKey
        {
            get => selectedPinOrCrKey;
            set => SetProperty(ref selectedPinOrCrKey, value);
        }

        public PinInfo SelectedPin
        {
            get => selectedPin;
            set => SetProperty(ref selectedPin, value);
        }

        public CRKeyInfo SelectedCrKey
        {
            get => selectedCrKey;
            set => SetProperty(ref selectedCrKey, value);
        }

        public PinStatus PinStatus
        {
            get => pinStatus;
            set => SetProperty(ref pinStatus, value);
        }

        public KeyDRecord KeyDRecord
        {
            get => keyDRecord;
            set => SetProperty(ref keyDRecord, value);
        }

        public List<string> ResetByList
        {
            get => resetByList;
            set => SetProperty(ref resetByList, value);
        }

        /// <summary>
        /// For this and each IsEnabled or IsVisible pair below, the getter ignores the backing
        /// field and computes its result from current state. The field only decides whether the
        /// setter raises a change notification.
        /// </summary>
        private bool isEnabledPinEnter;
        public bool IsEnabledPinEnter
        {
            get => GetIsEnabledPinEnter();
            set => SetProperty(ref isEnabledPinEnter, value);
        }

        private bool isEnabledPinChange;
        public bool IsEnabledPinChange
        {
            get => GetIsEnabledPinChange();
            set => SetProperty(ref isEnabledPinChange, value);
        }

        private bool isEnabledResetCount;
        public bool IsEnabledResetCount
        {
            get => GetIsEnabledResetCount();
            set => SetProperty(ref isEnabledResetCount, value);
        }

        private bool isVisiblePinInit;
        public bool IsVisiblePinInit
        {
            get => GetIsVisiblePinInit();
            set => SetProperty(ref isVisiblePinInit, value);
        }

        private bool isEnabledPinInit;
        public bool IsEnabledPinInit
        {
            get => GetIsEnabledPinInit();
            set => SetProperty(ref isEnabledPinInit, value);
        }

        private bool isEnabledPinUnlock;
        public bool IsEnabledPinUnlock
        {
            get => GetIsEnabledPinUnlock();
            set => SetProperty(ref isEnabledPinUnlock, value);
        }

        private bool isEnabledCrKeyEnter;
        public bool IsEnabledCrKeyEnter
        {
            get => GetIsEnabledCrKeyEnter();
            set => SetProperty(ref isEnabledCrKeyEnter, value);
        }

        private bool isEnabledCrKeyChange;
        public bool IsEnabledCrKeyChange
        {
            get => GetIsEnabledCrKeyChange();
            set => SetProperty(ref isEnabledCrKeyChange, value);
        }
        #endregion

        #region public
        /// <summary>
        /// Rebuilds PinStatus, PukFileExists and ResetByList for SelectedPin. If SelectedPin is
        /// null, all three stay cleared and only the refresh is raised.
        /// </summary>
        public void ChangePin()
        {
            // Clearing first means a failed card read leaves empty state instead of values from
            // the previous PIN.
            PinStatus = null;
            PukFileExists = false;
            ResetByList = null;

            var card = GlobalIni.MyCard;

            try
            {
                // read pin data
                if (SelectedPin != null)
                {
                    if (SelectedPin.GlobalPin == false)
                    {
                        // Runs before getPinStatus, so the status read follows the selection of
                        // the PIN's application. Global PINs skip the selection.
                        GlobalIni.MyCard.SelectApplicationbyAppID(SelectedPin.AID);
                    }

                    PinStatus = card.getPinStatus(SelectedPin.IDAsByte);

                    // set PinLen for PinPad
                    if(GlobalIni.MyVersion.UsePinPad == true)
                    {
                        if(PinStatus.NullPin == true)
                        {
                            // When the PIN has no value yet, the PinPad length is 6, or MinLen when
                            // that is longer. For example, MinLen 8 gives MaxLen 8, and MinLen 4
                            // gives MaxLen 6.
                            SelectedPin.MaxLen = System.Math.Max(6, SelectedPin.MinLen);
                        }
                        else
                        {
                            // Reloads the PIN definitions and takes MaxLen from the fresh entry,
                            // capped at 12. For example, 16 gives 12 and 8 gives 8. If no entry
                            // matches the ID, the exception is caught below and ResetByList stays
                            // null.
                            GlobalIni.ReloadPins();
                            SelectedPin.MaxLen = System.Math.Min(GlobalIni.MyGlobals.getPinInfoByPinId(SelectedPin.ID).MaxLen, 12);
                        }
                    }

                    // puk file exists ?
                    if (SelectedPin.isPuk == true)
                    {
                        PukFileExists = card.FileExists(SelectedPin.PukFile);
                    }

                    // Built in a fixed order: ResetBy name, then CR name, then PUK and PUKNEW.
                    // When no option applies, the list is empty but not null, and
                    // GetIsEnabledPinUnlock then returns false.
                    var retlist = new List<string>();

                    // get ResetBy info
                    if (SelectedPin.ResetBy != "")
                    {
                        // status Pin "unlock" by AdminPIN ?
                        PinStatus pinstatus = card.getPinStatus(SelectedPin.ResetByAsByte);
                        // A reset-by PIN counts only when it has a value and is not locked,
                        // because otherwise it cannot be entered to unlock this PIN.
                        if ((pinstatus != null) && ((pinstatus.NullPin == false) && (pinstatus.Locked == false)))
                        {
                            retlist.Add(SelectedPin.ResetbyName);
                        }
                    }

                    // get ResetByCR info
                    if (SelectedPin.ResetByCR != "")
                    {
                        // Added without any status check on the key.
                        retlist.Add(SelectedPin.ResetbyCRName);
                    }

                    // get ResetByStatic info
                    if (SelectedPin.StaticResetPUK)
                    {
                        retlist.Add("PUK");
                        retlist.Add("PUKNEW");
                    }

                    // update ResetByList
                    ResetByList = retlist;
                }
            }
            catch (System.Exception e)
            {
                // Failures are only written to the console. Execution continues to the refresh,
                // which still runs.
                System.Console.WriteLine("Exception: {0}", e.Message);
            }

            // A null property name tells bindings that every property changed, so all computed
            // getters are evaluated again.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(null));
        }

        /// <summary>
        /// Replaces KeyDRecord with the status read for SelectedCrKey, or leaves it null when there
        /// is no selection or the read throws.
        /// </summary>
        public void ChangeCrKey()
        {
            KeyDRecord = null;

            var card = GlobalIni.MyCard;

            try
            {
                // read KeyD data
                if (SelectedCrKey != null)
                {
                    KeyDRecord = card.getGlobalKeyStatus(SelectedCrKey.IDAsByte, SelectedCrKey.KeyDFileAsShort);
                }
            }
            catch (System.Exception e)
            {
                System.Console.WriteLine("Exception: {0}", e.Message);
            }

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(null));
        }
        #endregion

        #region private

        /// <summary>
        /// True only after a status read shows the PIN has a value and is not locked. The change
        /// and reset-count getters below use the same condition.
        /// </summary>
        private bool GetIsEnabledPinEnter()
        {
            if ((PinStatus != null) && (PinStatus.NullPin == false) && (PinStatus.Locked == false))
            {
                return true;
            }
            return false;
        }

        private bool GetIsEnabledPinChange()
        {
            if ((PinStatus != null) && (PinStatus.NullPin == false) && (PinStatus.Locked == false))
            {
                return true;
            }
            return false;
        }


        private bool GetIsEnabledResetCount()
        {
            if ((PinStatus != null) && (PinStatus.NullPin == false) && (PinStatus.Locked == false))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Initialisation is offered only while the PIN has no value yet, which is the opposite of
        /// the enter and change conditions.
        /// </summary>
        private bool GetIsEnabledPinInit()
        {
            if ((PinStatus != null) && (PinStatus.NullPin == true))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Depends only on the PIN type, not on its status. The button shows for every non-PUK PIN,
        /// even before any status has been read.
        /// </summary>
        private bool GetIsVisiblePinInit()
        {
            if ((SelectedPin != null) && (SelectedPin.isPuk == false))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Both branches need at least one reset option and a PIN with a value. Only the card types
        /// matched by IsHBA also require the PIN to be locked. For example, an unlocked PIN with
        /// ResetByList ["PUK","PUKNEW"] gives false on those cards and true on others.
        /// </summary>
        private bool GetIsEnabledPinUnlock()
        {
            if (IsHBA())
            {
                if ((ResetByList != null) && (ResetByList.Count() > 0) && (PinStatus != null) && (PinStatus.NullPin == false) && (PinStatus.Locked == true))
                {
                    return true;
                }
            }
            else
            {
                if ((ResetByList != null) && (ResetByList.Count() > 0) && (PinStatus != null) && (PinStatus.NullPin == false))
                {
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// True when the process is elevated or access control is off. GetIsEnabledCrKeyChange uses
        /// the identical rule.
        /// </summary>
        private bool GetIsEnabledCrKeyEnter()
        {
            if ((GlobalIni.MyVersion.IsElevated == true) || GlobalIni.MyVersion.UseAccessControl == false)
            {
                return true;
            }
            return false;
        }

        private bool GetIsEnabledCrKeyChange()
        {
            if ((GlobalIni.MyVersion.IsElevated == true) || GlobalIni.MyVersion.UseAccessControl == false)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns null while GlobalIni.MyGlobals is not loaded. GetCrKeyInfoByName behaves the
        /// same way.
        /// </summary>
        public PinInfo GetPinInfoByName(string name)
        {
            if (GlobalIni.MyGlobals != null)
            {
                return GlobalIni.MyGlobals.getPinInfoByPinName(name);
            }
            return null;
        }


        public CRKeyInfo GetCrKeyInfoByName(string name)
        {
            if (GlobalIni.MyGlobals != null)
            {
                return GlobalIni.MyGlobals.getCRKeyInfoByKeyName(name);
            }
            return null;
        }

        /// <summary>
        /// Compares the card type against eight fixed strings by exact, case-sensitive equality and
        /// calls getCardType again for each comparison. Returns false when no card is present.
        /// </summary>
        public bool IsHBA()
        {
            if (GlobalIni.MyCard != null)
            {
                // hba 
                if (GlobalIni.MyCard.getCardType() == "Heilberufsausweis G2")
                {
                    return true;
                }

                // hba
                if (GlobalIni.MyCard.getCardType() == "D27600014601")
                {
                    return true;
                }

                // hba: Arztausweis
                if (GlobalIni.MyCard.getCardType() == "elektronischer Arztausweis")
                {
                    return true;
                }

                // hba: Psychotherapeutenausweis
                if (GlobalIni.MyCard.getCardType() == "elektronischer Psychotherapeutenausweis")
                {
                    return true;
                }

                // hba: Zahnarztausweis
                if (GlobalIni.MyCard.getCardType() == "elektronischer Zahnarztausweis")
                {
                    return true;
                }

                // hba: Institutionskarte
                if (GlobalIni.MyCard.getCardType() == "Institutionskarte")
                {
                    return true;
                }

                // hba: KBV Praxiskarte
                if (GlobalIni.MyCard.getCardType() == "Kassenärztliche Bundesvereingung Praxisausweis")
                {
                    return true;
                }

                // hba: KZBV Praxiskarte
                if (GlobalIni.MyCard.getCardType() == "Kassenzahnärztliche Bundesvereinigung Praxisausweis")
                {
                    return true;
                }
            }
            return false;
        }      

        /// <summary>
        /// Returns the same value it places in retval, so callers can use either one.
        /// </summary>
        public PinVerifyReturn DoPinVerify(byte[] pinNew,out PinRuleReturnValue retval)
        {
            // An elevated process skips every PIN rule and always gets Success.
            if (Util.IsProcessElevated())
            {
                retval = new PinRuleReturnValue(null, PinVerifyReturn.Success);
                return PinVerifyReturn.Success;
            }

            // Encoding.ASCII turns each byte above 0x7F into '?', so such characters reach the
            // rules as '?'.
            string sPinNew = System.Text.Encoding.ASCII.GetString(pinNew);

            // Init Pin Verify Rules
            PinVerify pinVerify = new PinVerify();
            if (pinVerify.Init(PinVerifyRules) == false)
            {
                // Without rules the PIN is not passed: callers and retval get NoRules.
                retval = new PinRuleReturnValue(null, PinVerifyReturn.NoRules);
                return PinVerifyReturn.NoRules;
            }

            // Needs SelectedPin to be set. The length limits come from SelectedPin, so a MaxLen
            // adjusted by ChangePin for the PinPad applies here too.
            return pinVerify.Verify(sPinNew, SelectedPin.MinLen, SelectedPin.MaxLen,out retval);
        }
        #endregion 

        #region INotifyPropertyChanged       

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Returns true and notifies only when the value differs by object.Equals. For lists this
        /// is a reference comparison, so a new list with the same contents still notifies.
        /// </summary>
        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (object.Equals(storage, value))
            {
                return false;
            }

            storage = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name when no name is passed.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }      
        #endregion
    }
}
