/*
 * Builds, in code, a page that lists the card's PINs and CR keys and lets the user enter, change,
 * reset, initialize or unlock a PIN, or enter or change a CR key. The constructor builds the
 * controls and loads the shared layout. Init then fills a PinHandlingViewModel that every binding
 * reaches through the Model property, with the page itself as the binding context. The PIN
 * handlers check for a connected card and select the PIN's application when it is not global. They
 * then show either a pin-pad popup, driven from a worker thread, or an on-screen popup awaited on
 * the UI thread; the CR key handlers go straight to an authentication popup. A matching Check
 * method turns each result into a localized Notification, mostly re-runs
 * SelectedPinOrCrKey_Changed to reload the selected item, and shows the notification.
 */
using CardManager.Classes;
using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui;
using CommunityToolkit.Maui.Converters;
using CommunityToolkit.Maui.Core;
using CommunityToolkit.Maui.Views;
using libSmartCard;
using libSmartCard.Utility;
using Microsoft.Maui.Controls;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Threading;
using UraniumUI.Material.Controls;

namespace CardManager.Views;

public partial class PinHandling : BasePage
{
    /// <summary>
    /// View model created once by Init; it holds the combined PIN and key list, the current
    /// selection and the enable flags that the controls bind to.
    /// </summary>
    public PinHandlingViewModel Model { get; set; }

    public PinHandling()
	{
        try
        {
            // Builds the controls and sets Content, which LoadBaseLayout takes as its input, so
            // this call has to come first.
            InitializeComponent();

            // Load the layout that is shared among all pages
            LoadBaseLayout(Content);

            // Reads the configuration and the rule file; if the rule file cannot be read, the
            // exception is thrown here and ends in the catch below.
            Init();

            // Assigned last: the Model paths are resolved when the context is set, and Model's
            // plain auto-property raises no change event, so a Model assigned afterwards would
            // leave every binding empty.
            BindingContext = this;            
        }
        catch
        {
            // Errors are handled by the mainpage.
            if (AppShell.Instance != null)
            {
                // Any construction failure, including one from Init, sends the user back to the
                // main page, but only when the shell exists; otherwise the exception is swallowed
                // and the page stays as far as it got.
                MauiProgram.ShellNavigationTo("MainPage");
            }
        }
	}

    /// <summary>
    /// Merges the pins for the inserted card with the global CR keys into one list, pins first. It
    /// also loads the PIN rule file into a DataSet and hands all of this, with GlobalIni, to a new
    /// view model.
    /// </summary>
    protected void Init()
    {
        List<PinInfo> pinInfos = new List<PinInfo>();
        List<CRKeyInfo> crKeyInfos = new List<CRKeyInfo>();
        List<object> tempPinInfos = new List<object>();
        DataSet pinVerifyRules = new DataSet();

        pinInfos = GlobalIni.MyGlobals.Pins;
        // Narrows the configured pins to the application that matches the card type; see
        // FilterPins.
        pinInfos = FilterPins(pinInfos, GlobalIni.MyCard);
        crKeyInfos = GlobalIni.MyGlobals.GlobalCRKeys;
        // The list is List<object> because it holds both PinInfo and CRKeyInfo items;
        // SelectedPinOrCrKey_Changed later tells them apart by their runtime type.
        tempPinInfos.AddRange(pinInfos);
        tempPinInfos.AddRange(crKeyInfos);

        // Path.Combine returns its second argument unchanged when that argument is rooted, so the
        // assembly location only contributes when the resources path is relative.
        var PinVerificationPath = Path.GetFullPath(Path.Combine(Assembly.GetExecutingAssembly().Location, Util.GetResourcesPath() + @"/config/libPinVerifyRules.xml"));
        // ReadXml loads the rule file's tables into the DataSet and throws if the file cannot be
        // opened, which the constructor's catch handles.
        pinVerifyRules.ReadXml(PinVerificationPath);

        // Each popup is constructed with this Model, so the popups reach GlobalIni, the combined
        // list and the rule tables through it.
        Model = new PinHandlingViewModel()
        {
            GlobalIni = GlobalIni,
            PinAndCrKeyInfos = tempPinInfos,
            PinVerifyRules = pinVerifyRules
        };        
    }

    /// <summary>
    /// Returns a new list with only the pins of one application when the card type is one of two
    /// known types, and a copy of all pins for any other type. For example, card type "TCOS Z-Card
    /// 4.0" keeps only pins whose AppName is "Z-Card 4.0"; if none match, the result is empty. The
    /// card must be non-null, since getCardType is called on it directly.
    /// </summary>
    private List<PinInfo> FilterPins(List<PinInfo> pinInfos, SmartCard myCard)
    {
        List<PinInfo> retval = new List<PinInfo>();
        string strReplaceAppName = "";

        // The card type is compared against two exact strings, and each match picks the
        // application name whose pins are kept.
        if (myCard.getCardType() == "TCOS 4 IDLM")
        {
            strReplaceAppName = "IDKey 1.1 (736)";
        }
        else if (myCard.getCardType() == "TCOS Z-Card 4.0")
        {
            strReplaceAppName = "Z-Card 4.0";
        }

        // An empty name means the card type was not recognized, so no filtering applies.
        if (strReplaceAppName == "")
        {
            foreach (PinInfo pinInfo in pinInfos)
            {
                retval.Add(pinInfo);
            }
        }
        else
        {
            foreach (PinInfo pinInfo in pinInfos)
            { 
                // The comparison is exact and case-sensitive; pins of every other application are
                // dropped.
                if (pinInfo.AppName == strReplaceAppName)
                {
                    retval.Add(pinInfo);
                }
            }
        }

        return retval;
    }

    /// <summary>
    /// Refreshes the detail pane for the current selection. It sets exactly one of SelectedPin and
    /// SelectedCrKey and asks the model to reload its state. Besides handling list selection, the
    /// Check methods call it after an operation to reload values such as the retry counter. The
    /// runtime type is matched exactly, so a subclass of PinInfo or CRKeyInfo would take neither
    /// branch, and the selection must be non-null for GetType.
    /// </summary>
    private void SelectedPinOrCrKey_Changed(object sender, EventArgs e)
    {
        // Dismissing first means a notification from an earlier action never stays over the newly
        // loaded details.
        NotificationView.Dismiss();

        if (Model.SelectedPinOrCrKey.GetType() == typeof(PinInfo))
        {
            // Clearing the key hides the key pane, whose visibility is bound to SelectedCrKey
            // through IsNotNullConverter; both panes share one grid cell.
            Model.SelectedCrKey = null;
            Model.SelectedPin = (PinInfo)Model.SelectedPinOrCrKey;
            // Called after SelectedPin is set, so the model works on the newly chosen PIN.
            Model.ChangePin();
            
            if (Model.ResetByList != null)
            {
                // Index 0 becomes a localized placeholder; PickerPinUnlock_Changed ignores index
                // 0, so only entries from index 1 onwards start an unlock.
                Model.ResetByList.Insert(0, LocalizationResourceManager.Instance["UnlockPin"].ToString());
                
                // Affectation forcee: Probleme d attribution de la valeur DataBound au SelectedIndex
                PinUnlockPicker.ItemsSource = Model.ResetByList;
                // The picker gets an array copy of its own items in place of the list reference it
                // was just given.
                PinUnlockPicker.ItemsSource = PinUnlockPicker.GetItemsAsArray();
                // Shows the placeholder. If the index changes, this raises SelectedIndexChanged,
                // and PickerPinUnlock_Changed ends at once because the index is 0.
                PinUnlockPicker.SelectedIndex = 0;
            }
        }
        else if (Model.SelectedPinOrCrKey.GetType() == typeof(CRKeyInfo))
        {
            // Mirrors the PIN branch: clearing SelectedPin hides the PIN pane, unlock picker
            // included.
            Model.SelectedPin = null;
            Model.SelectedCrKey = (CRKeyInfo)Model.SelectedPinOrCrKey;
            Model.ChangeCrKey();            
        }
    }

    /// <summary>
    /// Verifies the selected PIN, and does nothing unless a card is connected. With the pin pad
    /// enabled in the version settings and supported by the card, the PIN is captured on the
    /// reader. Otherwise an on-screen popup asks for it, after an extra confirmation for PINs
    /// flagged isSigG.
    /// </summary>
    private async void ButtonPinEnter_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.Connected)
        {
            PinPopupReturn popupResponse = null;

            // A global PIN needs no application; for other PINs the card must have the PIN's AID
            // selected before the popup talks to it. SelectedPin is dereferenced here, so a PIN
            // must be selected.
            if (!Model.SelectedPin.GlobalPin)
            {
                // Before submitting to the popup we need to select the appropriate AID
                GlobalIni.MyCard.SelectApplicationbyAppID(Model.SelectedPin.AID);
            }

            // Both conditions are required: the pin pad must be enabled in MyVersion and the card
            // must report verify support on the pad.
            if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
            {
                LoginPinPadPopup popup = new LoginPinPadPopup(Model);
                // ShowPopup returns at once, so the popup stays on screen while the worker thread
                // below waits on the reader.
                this.ShowPopup(popup);

                // LoginPinPad blocks until the reader finishes, so it runs off the UI thread.
                // Closing the popup and showing the result must happen on the UI thread, so that
                // work is sent back through the dispatcher.
                Thread popupThread = new Thread(() =>
                {
                    // popupResponse is a captured local; the dispatched lambda reads it only after
                    // this assignment has completed.
                    popupResponse = popup.LoginPinPad();

                    Application.Current.Dispatcher.Dispatch(() =>
                    {
                        popup.Close();
                        CheckLoginResponse(popupResponse, e);
                    });
                });

                popupThread.Start();
            }
            else
            {
                if (Model.SelectedPin.isSigG)
                {
                    // DisplayAlert returns true for the OK button; choosing Cancel ends the
                    // handler before any popup appears.
                    if (!await DisplayAlert(Model.SelectedPin.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                        return;
                }

                LoginPopup popup = new LoginPopup(Model);
                // ShowPopupAsync completes when the popup closes. Its result is cast directly, so
                // the popup has to return a PinPopupReturn or null.
                object result = await this.ShowPopupAsync(popup);

                popupResponse = (PinPopupReturn)result;
                CheckLoginResponse(popupResponse, e);
            }
        }
    }

    /// <summary>
    /// Leaves the mapping of a login result to Util.CheckLoginResponse. A null notification means
    /// there is nothing to report, and the selection is then not reloaded either.
    /// </summary>
    private void CheckLoginResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        // User needs to be notified about the response
        Notification notification = Util.CheckLoginResponse(popupResponse, e);
        if (notification != null)
        {
            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }

    /// <summary>
    /// Same flow as ButtonPinEnter_Clicked, but for changing the PIN: the pin-pad branch depends on
    /// SupportsModifyPinPad instead of SupportsVerifyPinPad and uses the change popups.
    /// </summary>
    private async void ButtonPinChange_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.Connected)
        {
            PinPopupReturn popupResponse = null;

            if (!Model.SelectedPin.GlobalPin)
            {
                // Before submitting to the popup we need to select the appropriate AID
                GlobalIni.MyCard.SelectApplicationbyAppID(Model.SelectedPin.AID);
            }

            if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsModifyPinPad)
            {
                ChangePinPinPadPopup popup = new ChangePinPinPadPopup(Model);
                this.ShowPopup(popup);

                Thread popupThread = new Thread(() =>
                {
                    popupResponse = popup.ChangePinPinPad();

                    Application.Current.Dispatcher.Dispatch(() =>
                    {
                        popup.Close();
                        CheckPinChangeResponse(popupResponse, e);
                    });
                });

                popupThread.Start();
            }
            else
            {
                if (Model.SelectedPin.isSigG)
                {
                    if (!await DisplayAlert(Model.SelectedPin.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                        return;
                }

                ChangePinPopup popup = new ChangePinPopup(Model);
                object result = await this.ShowPopupAsync(popup);

                popupResponse = (PinPopupReturn)result;
                CheckPinChangeResponse(popupResponse, e);
            }
        }
    }

    /// <summary>
    /// Turns a change result into a notification. A null response or Cancelled shows nothing and
    /// skips the reload, and LoggedIn is success. PinVerifyError is mapped from the rule result.
    /// Any other value, CardRemoved included, shows ChangeFailed with the response's own message.
    /// </summary>
    private void CheckPinChangeResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse != null)
        {
            Notification notification = null;

            if (popupResponse.Login == LoginReturn.Cancelled)
            {
                return;
            }
            else if (popupResponse.Login == LoginReturn.LoggedIn)
            {
                // The success text depends on PukFileExists, read from the model at this moment.
                if (Model.PukFileExists)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ChangePukSuccess_Message"].ToString(), true, NotificationType.Success);
                }
                else
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ChangeSuccessful"].ToString(), true, NotificationType.Success);
                }

            }
            else if (popupResponse.Login == LoginReturn.PinVerifyError)
            {
                // Without a rule result there is no detail to show, so the method ends without
                // reloading the selection.
                if (popupResponse.Rule == null)
                    return;

                // A Success rule leaves notification null; the reload below still runs and Show
                // receives null.
                if (popupResponse.Rule.Value == PinVerifyReturn.Success)
                {

                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinTooShort)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooShort_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinTooLong)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooLong_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.RuleVerificationError)
                {
                    // Builds the text as header, newline, then a rule-specific line. For example,
                    // a non-Digits rule with Id 1 gives the RuledOut text, a newline and the Id1
                    // text. A Digits rule, or any Id other than 1 or 2, leaves only the header and
                    // the trailing newline.
                    string strMessage = LocalizationResourceManager.Instance["PinRuleRuledOut_Message"].ToString();

                    strMessage = strMessage + "\n";
                    if (popupResponse.Rule.Rule.RuleType != PinRuleType.Digits)
                    {
                        switch (popupResponse.Rule.Rule.Id)
                        {
                            case 1:
                            {
                                strMessage = strMessage + LocalizationResourceManager.Instance["PinRuleRuledOutId1_Message"].ToString();
                                break;
                            }
                            case 2:
                            {
                                strMessage = strMessage + LocalizationResourceManager.Instance["PinRuleRuledOutId2_Message"].ToString();
                                break;
                            }
                        }
                    }
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, strMessage);
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinNotInitialized)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinNotInitialized"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.UnknownError)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.NoRules)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleNoRules_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.Wrong)
                {
                    // Wrong reuses the unknown-error detail text.
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
            }
            else
            {
                // Other outcomes carry their own text in Message, which becomes the detail line.
                notification = new Notification(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, popupResponse.Message);
            }

            // Reloads the selected item so values such as the retry counter reflect the attempt.
            // This must run before Show, because the reload dismisses whatever notification is
            // visible.
            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }

    /// <summary>
    /// Resets the retry counter by going through the same login popups, pin-pad or on-screen, as
    /// ButtonPinEnter_Clicked, but reports the result through CheckResetCountResponse.
    /// </summary>
    private async void ButtonResetCount_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.Connected)
        {
            PinPopupReturn popupResponse = null;

            if (!Model.SelectedPin.GlobalPin)
            {
                // Before submitting to the popup we need to select the appropriate AID
                GlobalIni.MyCard.SelectApplicationbyAppID(Model.SelectedPin.AID);
            }


            // As in the enter handler, the pin-pad branch is chosen on SupportsVerifyPinPad.
            if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
            {
                LoginPinPadPopup popup = new LoginPinPadPopup(Model);
                this.ShowPopup(popup);

                Thread popupThread = new Thread(() =>
                {
                    popupResponse = popup.LoginPinPad();

                    Application.Current.Dispatcher.Dispatch(() =>
                    {
                        popup.Close();
                        CheckResetCountResponse(popupResponse, e);
                    });
                });

                popupThread.Start();
            }
            else
            {
                if (Model.SelectedPin.isSigG)
                {
                    if (!await DisplayAlert(Model.SelectedPin.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                        return;
                }

                LoginPopup popup = new LoginPopup(Model);
                object result = await this.ShowPopupAsync(popup);

                popupResponse = (PinPopupReturn)result;
                CheckResetCountResponse(popupResponse, e);
            }
        }
    }

    /// <summary>
    /// Works like CheckPinChangeResponse, with three differences: CardRemoved is also ignored, the
    /// texts are the retry-counter ones, and PinNotInitialized shows the unknown-error detail.
    /// </summary>
    private void CheckResetCountResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse != null)
        {
            Notification notification = null;

            if (popupResponse.Login == LoginReturn.Cancelled || popupResponse.Login == LoginReturn.CardRemoved)
            {
                return;
            }
            else if (popupResponse.Login == LoginReturn.LoggedIn)
            { 
                // A successful verification is reported as a successful counter reset.
                notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterSuccess_Message"].ToString(), true, NotificationType.Success);
            }
            else if (popupResponse.Login == LoginReturn.PinVerifyError)
            {
                if (popupResponse.Rule == null)
                    return;

                if (popupResponse.Rule.Value == PinVerifyReturn.Success)
                {

                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinTooShort)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooShort_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinTooLong)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooLong_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.RuleVerificationError)
                {
                    string strMessage = LocalizationResourceManager.Instance["PinRuleRuledOut_Message"].ToString();

                    strMessage = strMessage + "\n";
                    if (popupResponse.Rule.Rule.RuleType != PinRuleType.Digits)
                    {
                        switch (popupResponse.Rule.Rule.Id)
                        {
                            case 1:
                                {
                                    strMessage = strMessage + LocalizationResourceManager.Instance["PinRuleRuledOutId1_Message"].ToString();
                                    break;
                                }
                            case 2:
                                {
                                    strMessage = strMessage + LocalizationResourceManager.Instance["PinRuleRuledOutId2_Message"].ToString();
                                    break;
                                }
                        }
                    }
                    // The rule text built above becomes the detail under the retry-counter failure
                    // title.
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, strMessage);
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinNotInitialized)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.UnknownError)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.NoRules)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleNoRules_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.Wrong)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
            }
            else
            {
                // Failures outside rule checking show the response's own message as detail.
                notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, popupResponse.Message);
            }

            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }
    /// <summary>
    /// Initializes the selected PIN with the same application-selection and isSigG steps as the
    /// other PIN handlers; the pin-pad branch is gated on SupportsVerifyPinPad and uses
    /// InitPinPinPadPopup.
    /// </summary>
    private async void ButtonPinInit_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.Connected)
        {
            PinPopupReturn popupResponse = null;

            if (!Model.SelectedPin.GlobalPin)
            {
                // Before submitting to the popup we need to select the appropriate AID
                GlobalIni.MyCard.SelectApplicationbyAppID(Model.SelectedPin.AID);
            }


            if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
            {
                InitPinPinPadPopup popup = new InitPinPinPadPopup(Model);
                this.ShowPopup(popup);

                Thread popupThread = new Thread(() =>
                {
                    popupResponse = popup.InitPinPinPad();

                    Application.Current.Dispatcher.Dispatch(() =>
                    {
                        popup.Close();
                        CheckPinInitResponse(popupResponse, e);
                    });
                });

                popupThread.Start();
            }
            else
            {
                if (Model.SelectedPin.isSigG)
                {
                    if (!await DisplayAlert(Model.SelectedPin.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                        return;
                }

                InitPinPopup popup = new InitPinPopup(Model);
                object result = await this.ShowPopupAsync(popup);

                popupResponse = (PinPopupReturn)result;
                CheckPinInitResponse(popupResponse, e);
            }
        }
    }

    /// <summary>
    /// Turns an initialization result into a notification. Cancelled and CardRemoved end silently,
    /// and PinNotInitialized, UnknownError and Wrong all share the unknown-error detail.
    /// </summary>
    private void CheckPinInitResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse != null)
        {
            Notification notification = null;

            if (popupResponse.Login == LoginReturn.Cancelled ||
                popupResponse.Login == LoginReturn.CardRemoved)
            {
                return;
            }
            else if (popupResponse.Login == LoginReturn.LoggedIn)
            {
                notification = new Notification(LocalizationResourceManager.Instance["InitializePinSuccess_Message"].ToString(), true, NotificationType.Success);
            }
            else if (popupResponse.Login == LoginReturn.PinVerifyError)
            {
                if (popupResponse.Rule == null)
                    return;
                
                if (popupResponse.Rule.Value == PinVerifyReturn.Success)
                {

                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinTooShort)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooShort_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinTooLong)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooLong_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.RuleVerificationError)
                {
                    string strMessage = LocalizationResourceManager.Instance["PinRuleRuledOut_Message"].ToString();

                    strMessage = strMessage + "\n";
                    if (popupResponse.Rule.Rule.RuleType != PinRuleType.Digits)
                    {
                        switch (popupResponse.Rule.Rule.Id)
                        {
                            case 1:
                                {
                                    strMessage = strMessage + LocalizationResourceManager.Instance["PinRuleRuledOutId1_Message"].ToString();
                                    break;
                                }
                            case 2:
                                {
                                    strMessage = strMessage + LocalizationResourceManager.Instance["PinRuleRuledOutId2_Message"].ToString();
                                    break;
                                }
                        }
                    }
                    // Here the assembled rule text itself becomes the title, with no
                    // InitializePinFail header and no detail.
                    notification = new Notification(strMessage, true, NotificationType.Fail);
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinNotInitialized)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.UnknownError)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.NoRules)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleNoRules_Message"].ToString());
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.Wrong)
                {
                    notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
            }
            else
            {
                notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, popupResponse.Message);
            }

            // Reloads the PIN state before showing the result, as in the other checks.
            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }

    /// <summary>
    /// Treats the picker as an action menu: it reads the chosen index, snaps back to the
    /// placeholder, and starts the unlock that matches the chosen name. A name equal to the PIN's
    /// ResetbyCRName unlocks through CR authentication followed by ResetPinCRPopup. A name equal to
    /// ResetbyName unlocks by entering that other PIN. If both names match, the CR path wins; if
    /// neither matches, nothing happens.
    /// </summary>
    private async void PickerPinUnlock_Changed(object sender, EventArgs e)
    {
        Picker selector = (Picker)sender;
        int itemIndex = selector.SelectedIndex;
        // Resetting to 0 raises this handler again with index 0, which returns at once; the index
        // saved above is what drives the current call.
        selector.SelectedIndex = 0;

        string resetByName;

        if (itemIndex > 0) //vermeide falschen Value (-1). Außerdem Index 0 ausschließen, weil als Text verwendet ("Unlock with"/"Entsperren mit")
        {
            resetByName = (string)selector.ItemsSource[itemIndex]; //ItemsSource ist ok, da Ddd reinen Text auflistet.
        }
        else
        {
            return; //Wenn 0 gewählt, dann war es nur der Default-Eintrag.
        }

        // The card check comes after the picker has been reset, so without a card the choice is
        // discarded without a message.
        if (GlobalIni.MyCard is not null && GlobalIni.MyCard.Connected)
        {
            if (Model.SelectedPin.ResetbyCRName == resetByName)
            {

                AuthenticateCRPopup popup = new AuthenticateCRPopup(Model, useResetCR: true);         //Für Unblock: Card-Reset-Auth
                // A null result or Cancelled stops silently; any result other than LoggedIn shows
                // AuthenticationFailed without reloading the selection.
                PinPopupReturn popupResponse = (PinPopupReturn)await this.ShowPopupAsync(popup);

                if (popupResponse == null || popupResponse.Login == LoginReturn.Cancelled)
                {
                    return;
                }
                else if (popupResponse.Login == LoginReturn.LoggedIn) //Abfrage aufgrund Pop-Up-Anzeige
                {
                }
                else
                {
                    Notification notification = new(LocalizationResourceManager.Instance["AuthenticationFailed"].ToString(), true, NotificationType.Fail, null);
                    NotificationView.Show(notification);
                    return; //Return sorgt dafür, dass es nicht weitergeht.
                }

                //Wenn hier, dann Authentication beim Card-Reset erfolgreich. Jetzt Reset-Popup Card-Reset
                ResetPinCRPopup resetPopup = new ResetPinCRPopup(Model);

                // The reset result alone decides the message: LoggedIn is success, and anything
                // else except null or Cancelled is UnlockPinFail. Only those two outcomes reload
                // the selection.
                PinPopupReturn response = (PinPopupReturn)await this.ShowPopupAsync(resetPopup);
                if (response == null || response.Login == LoginReturn.Cancelled) //Abfrage aufgrund Pop-Up-Anzeige
                {
                }
                else
                {

                    Notification notification = null;

                    if (response.Login == LoginReturn.LoggedIn) //Abfrage aufgrund Pop-Up-Anzeige
                    {
                        notification = new(LocalizationResourceManager.Instance["UnlockPinSuccess_Message"].ToString(), true, NotificationType.Success, null);
                    }
                    else
                    {
                        notification = new(LocalizationResourceManager.Instance["UnlockPinFail_Message"].ToString(), true, NotificationType.Fail, null);
                    }
                    SelectedPinOrCrKey_Changed(this, e);
                    NotificationView.Show(notification);
                }
            }
            else if (Model.SelectedPin.ResetbyName == resetByName)
            {
                PinPopupReturn popupResponse = null;

                if (Model.SelectedPin.GlobalPin == false) //Bei Globalen PINs keine Applikationswahl notwendig.
                    GlobalIni.MyCard.SelectApplicationbyAppID(Model.SelectedPin.AID);

                if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
                {
                    ResetPinPinPadPopup popup = new ResetPinPinPadPopup(Model);
                    this.ShowPopup(popup);

                    // Same worker-thread pattern as the other pin-pad handlers; Start passes no
                    // argument, so ctx is null and unused.
                    Thread workerThread = new Thread(ctx =>
                    {
                        popupResponse = popup.ResetPinPinPad();

                        Microsoft.Maui.Controls.Application.Current.Dispatcher.Dispatch(() =>
                        {
                            popup.Close(null);
                            CheckPinResetResponse(popupResponse, e);
                        });
                    });
                    workerThread.Start();
                }
                else
                {
                    if (Model.SelectedPin.isSigG) //Bei reinen Lesegeräten muss das Gerät selbst die PIN abfragen.
                    {
                        if (!await DisplayAlert(Model.SelectedPin.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                        {
                            return;
                        }
                    }
                    // The length limits come from the PIN named in the picker entry, not from the
                    // selected PIN. For example, a match with MinLen 8 and MaxLen 12 passes 8 and
                    // 12 to the popup; no match keeps 6 and 24.
                    PinInfo pinInfo = Model.GetPinInfoByName(resetByName);
                    int minLength = 6;
                    int maxLength = 24;
                    if (pinInfo is not null)
                    {
                        minLength = pinInfo.MinLen;
                        maxLength = pinInfo.MaxLen;
                    }
                    ResetPinPopup popup = new ResetPinPopup(Model, minLength, maxLength);
                    Object returnObject = await this.ShowPopupAsync(popup);

                    popupResponse = (PinPopupReturn)returnObject;
                    CheckPinResetResponse(popupResponse, e);
                }
            }
        }
    }

    /// <summary>
    /// Turns an unlock-by-PIN result into a notification using the general change texts. The
    /// structure matches the other PIN checks, written as a switch; Cancelled and CardRemoved end
    /// without a message.
    /// </summary>
    private void CheckPinResetResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse == null)
        {
            return;
        }

        Notification notification = null;

        if (popupResponse.Login == LoginReturn.Cancelled || popupResponse.Login == LoginReturn.CardRemoved) //Abbruch abfangen.
        {   
            return;
        }
        else if (popupResponse.Login == LoginReturn.LoggedIn)
        {
            notification = new(LocalizationResourceManager.Instance["ChangeSuccessful"].ToString(), true, NotificationType.Success, null);
            
        }
        else if (popupResponse.Login == LoginReturn.PinVerifyError)
        {
            if (popupResponse.Rule == null)
                return;

            switch (popupResponse.Rule.Value)
            {
                case PinVerifyReturn.Success:
                    break;
                case PinVerifyReturn.PinTooShort:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooShort_Message"].ToString());
                    break;
                case PinVerifyReturn.PinTooLong:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooLong_Message"].ToString());
                    break;
                case PinVerifyReturn.RuleVerificationError:
                    String msg = LocalizationResourceManager.Instance["PinRuleRuledOut_Message"].ToString() + "\n";
                    // Id-specific text is added only when the rule type is not the enum's default
                    // value.
                    if (popupResponse.Rule.Rule.RuleType != default(PinRuleType))
                    {
                        switch (popupResponse.Rule.Rule.Id)
                        {
                            case 1:
                                msg += LocalizationResourceManager.Instance["PinRuleRuledOutId1_Message"].ToString() ;
                                break;
                            case 2:
                                msg += LocalizationResourceManager.Instance["PinRuleRuledOutId2_Message"].ToString();
                                break;
                            default:
                                break;
                        }
                    }
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, msg);
                    break;
                case PinVerifyReturn.UnknownError:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                    break;
                case PinVerifyReturn.PinNotInitialized:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                    break;
                case PinVerifyReturn.NoRules:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleNoRules_Message"].ToString());
                    break;
                case PinVerifyReturn.Wrong:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                    break;
                default:
                    break;
            }
        }
        else
        {
            // Results outside rule checking show the response's own message as detail.
            notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, popupResponse.Message);
        }


        SelectedPinOrCrKey_Changed(this, e); //Aufruf um Zähler zu aktualisieren.
        NotificationView.Show(notification);
    }

    /// <summary>
    /// Authenticates the selected CR key with the normal, not the reset, authentication popup; no
    /// application is selected first and there is no pin-pad path.
    /// </summary>
    private async void ButtonCrKeyEnter_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard is not null && GlobalIni.MyCard.Connected)
        {
            AuthenticateCRPopup popup = new AuthenticateCRPopup(Model, useResetCR: false); 
            PinPopupReturn popupResponse = (PinPopupReturn)await this.ShowPopupAsync(popup);
            CheckCrKeyEnterResponse(popupResponse, e);
        }
    }

    /// <summary>
    /// Any result that is neither a cancellation nor LoggedIn counts as a failed authentication,
    /// and the selection is reloaded for both outcomes.
    /// </summary>
    private void CheckCrKeyEnterResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse == null)
        {
            return;
        }

        Notification notification = null;

        if (popupResponse.Login == LoginReturn.Cancelled || popupResponse.Login == LoginReturn.CardRemoved) //Abbruch abfangen.
        {
            return;
        }
        else if (popupResponse.Login == LoginReturn.LoggedIn) //Abfrage aufgrund Pop-Up-Anzeige
        {
            notification = new(LocalizationResourceManager.Instance["AuthenticationSuccessful"].ToString(), true, NotificationType.Success, null);
        }
        else
        {
            notification = new(LocalizationResourceManager.Instance["AuthenticationFailed"].ToString(), true, NotificationType.Fail, null);
        }

        SelectedPinOrCrKey_Changed(this, e);
        NotificationView.Show(notification);
    }

    /// <summary>
    /// Changing a key takes two popups: authentication with the current key must end in LoggedIn
    /// before ChangeCrKeyPopup is shown. CardRemoved from the first popup is not filtered and shows
    /// AuthenticationFailed.
    /// </summary>
    private async void ButtonCrKeyChange_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard is not null && GlobalIni.MyCard.Connected)
        {
            AuthenticateCRPopup authCRPopup = new AuthenticateCRPopup(Model, useResetCR: false);
            PinPopupReturn popupResponse = (PinPopupReturn)await this.ShowPopupAsync(authCRPopup);

            if (popupResponse == null || popupResponse.Login == LoginReturn.Cancelled)
            {
                return;
            }
            else if (popupResponse.Login == LoginReturn.LoggedIn) //Abfrage aufgrund Pop-Up-Anzeige
            { }
            else
            {
                Notification notification = new(LocalizationResourceManager.Instance["AuthenticationFailed"].ToString(), true, NotificationType.Fail, null);
                // The failure is shown without reloading the selection, and the change popup never
                // opens.
                NotificationView.Show(notification);
                return; //Return sorgt dafür, dass es nicht weitergeht.
            }

            ChangeCrKeyPopup popup = new ChangeCrKeyPopup(Model);
            // The change popup's result is unboxed directly to bool; true is reported as a
            // successful key change.
            bool returnObject = (bool)await this.ShowPopupAsync(popup);
            CheckCrKeyChangeResponse(returnObject, e);
        }
    }

    /// <summary>
    /// Only success or failure is known here, so there is no detail text; the selection is reloaded
    /// in both cases.
    /// </summary>
    private void CheckCrKeyChangeResponse(bool popupResponse, EventArgs e)
    {

        Notification notification = null;

        if (popupResponse == true)
        {
            notification= new(LocalizationResourceManager.Instance["ChangeKeySuccessful"].ToString(), true, NotificationType.Success, null);
        }
        else
        {
                notification = new(LocalizationResourceManager.Instance["ChangeKeyFailed"].ToString(), true, NotificationType.Fail, null);
        }

        SelectedPinOrCrKey_Changed(this, e); //Aufruf um Zähler zu aktualisieren.
        NotificationView.Show(notification);
    }

    protected override void OnAppearing()
    {
        base.OnAppearing();
        // The size handler is attached while the page is shown and detached in OnDisappearing, so
        // returning to the page does not attach it twice.
        SizeChanged += OnPageSizeChanged;
    }

    protected override void OnDisappearing()
    {
        base.OnDisappearing();
        SizeChanged -= OnPageSizeChanged;
    }
    private void OnPageSizeChanged(object sender, System.EventArgs e)
    {
        // Keeps the activity indicator as wide as the page, and skips the update when there is no
        // indicator.
        if(PageActivityIndicator != null)
            PageActivityIndicator.SetWidth(this.Width);
    }

    /// <summary>
    /// Kept as fields so the event handlers can reach these controls built in code; PinUnlockPicker
    /// gets its items from SelectedPinOrCrKey_Changed.
    /// </summary>
    private CollectionView PinAndCrKeyCollectionView;
    private Picker PinUnlockPicker;

    /// <summary>
    /// Builds the whole control tree in code and assigns it to Content. The page's Resources are
    /// replaced by a dictionary holding only the two converters, so named styles come from the
    /// application resources. Every data binding uses a "Model." path because the page itself is
    /// the binding context.
    /// </summary>
    private void InitializeComponent ()
    {
        var isNotNullConverter = new IsNotNullConverter ();
        var invertedBoolConverter = new InvertedBoolConverter ();
        Resources = new ResourceDictionary
        {
            { "IsNotNullConverter", isNotNullConverter },
            { "InvertedBoolConverter", invertedBoolConverter }
        };

        // Indexes the application resources directly, so each key passed here has to exist there,
        // unlike FindStyle, which falls back to null.
        static Style StyleOf (string key) => (Style) Application.Current!.Resources [key];

        // Produces the binding for a localized text from TranslateExtension by resource name;
        // ProvideValue is called without a service provider.
        static BindingBase Translate (string name) =>
            new TranslateExtension { Name = name }.ProvideValue (null!);

        // Creates a grid with the given numbers of Auto rows and columns; a count of zero adds
        // none, leaving the grid's single implicit row or column.
        static Grid AutoGrid (int rows, int columns)
        {
            var grid = new Grid ();
            for (int i = 0; i < rows; i++)
                grid.RowDefinitions.Add (new RowDefinition (GridLength.Auto));
            for (int i = 0; i < columns; i++)
                grid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Auto));
            return grid;
        }

        static Label TextLabel (BindingBase text)
        {
            var label = new Label ();
            label.SetBinding (Label.TextProperty, text);
            return label;
        }

        // Each action button binds IsEnabled to a model flag by path and its text to a localized
        // name, and gets its handler attached directly.
        static Button ActionButton (string isEnabledPath, string textName, EventHandler clicked)
        {
            var button = new Button { VerticalOptions = LayoutOptions.Center, HorizontalOptions = LayoutOptions.Center };
            button.SetBinding (VisualElement.IsEnabledProperty, new Binding (isEnabledPath));
            button.SetBinding (Button.TextProperty, Translate (textName));
            button.Clicked += clicked;
            return button;
        }

        // Three columns: the list sized to its content, a separator, and the detail area taking
        // the remaining width.
        var mainGrid = new Grid { Style = StyleOf ("MainGrid") };
        mainGrid.RowDefinitions.Add (new RowDefinition (GridLength.Star));
        mainGrid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Auto));
        mainGrid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Auto));
        mainGrid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Star));

        // List of PINs and cryptographic keys
        var listScroll = new ScrollView { Orientation = ScrollOrientation.Both };
        var listStack = new VerticalStackLayout ();
        var pinsHeader = TextLabel (Translate ("Pins"));
        pinsHeader.Style = StyleOf ("HeaderLabel");
        listStack.Children.Add (pinsHeader);

        PinAndCrKeyCollectionView = new CollectionView
        {
            Margin = new Thickness (0, 12, 0, 0),
            HorizontalOptions = LayoutOptions.Start,
            SelectionMode = SelectionMode.Single,
            ItemsLayout = new LinearItemsLayout (ItemsLayoutOrientation.Vertical) { ItemSpacing = 6 },
            ItemTemplate = CreatePinItemTemplate ()
        };
        // Both PinInfo and CRKeyInfo items appear in this list; the item template binds only Name,
        // which both types must therefore expose.
        PinAndCrKeyCollectionView.SetBinding (ItemsView.ItemsSourceProperty, new Binding ("Model.PinAndCrKeyInfos"));
        // The selection is written back to Model.SelectedPinOrCrKey through this binding, and
        // SelectedPinOrCrKey_Changed reads it from there.
        PinAndCrKeyCollectionView.SetBinding (SelectableItemsView.SelectedItemProperty, new Binding ("Model.SelectedPinOrCrKey"));
        PinAndCrKeyCollectionView.SelectionChanged += SelectedPinOrCrKey_Changed;
        listStack.Children.Add (PinAndCrKeyCollectionView);
        listScroll.Content = listStack;
        mainGrid.Add (listScroll, 0, 0);

        // A one-unit-wide BoxView serves as the vertical separator between list and details.
        mainGrid.Add (new BoxView { WidthRequest = 1, HorizontalOptions = LayoutOptions.Fill }, 1, 0);

        // Details of the selected PIN
        var pinScroll = new ScrollView { Orientation = ScrollOrientation.Both };
        // Shown only while a PIN is selected. The key pane occupies the same cell with the
        // opposite condition, which SelectedPinOrCrKey_Changed keeps by clearing one selection
        // whenever it sets the other.
        pinScroll.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedPin", converter: isNotNullConverter));
        var pinGrid = AutoGrid (3, 0);

        var pinHeader = TextLabel (new Binding ("Model.SelectedPin.Name"));
        pinHeader.Style = StyleOf ("HeaderLabel");
        pinGrid.Add (pinHeader, 0, 0);

        // Five Auto columns: four PIN buttons and the unlock picker.
        var pinButtons = AutoGrid (0, 5);
        pinButtons.ColumnSpacing = 6;
        pinButtons.Margin = new Thickness (0, 12, 0, 0);
        pinButtons.Add (ActionButton ("Model.IsEnabledPinEnter", "EnterPin", ButtonPinEnter_Clicked), 0, 0);
        pinButtons.Add (ActionButton ("Model.IsEnabledPinChange", "ChangePin", ButtonPinChange_Clicked), 1, 0);
        pinButtons.Add (ActionButton ("Model.IsEnabledResetCount", "ResetRetryCounter", ButtonResetCount_Clicked), 2, 0);
        var pinInitButton = ActionButton ("Model.IsEnabledPinInit", "InitializePin", ButtonPinInit_Clicked);
        // Initialization can be hidden altogether, not only disabled, through a separate model
        // flag.
        pinInitButton.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.IsVisiblePinInit"));
        pinButtons.Add (pinInitButton, 3, 0);

        PinUnlockPicker = new Picker ();
        // The same flag controls both the visibility and the enabled state of the unlock picker.
        PinUnlockPicker.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.IsEnabledPinUnlock"));
        PinUnlockPicker.SetBinding (VisualElement.IsEnabledProperty, new Binding ("Model.IsEnabledPinUnlock"));
        PinUnlockPicker.SelectedIndexChanged += PickerPinUnlock_Changed;
        // On iOS the selection is committed only when the picker closes, so scrolling through the
        // entries does not start an unlock.
        PinUnlockPicker.SetValue (Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific.Picker.UpdateModeProperty,
            Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific.UpdateMode.WhenFinished);
        pinButtons.Add (PinUnlockPicker, 4, 0);
        pinGrid.Add (pinButtons, 0, 1);

        var pinInfo = AutoGrid (8, 2);
        pinInfo.RowSpacing = 3;
        pinInfo.ColumnSpacing = 6;
        pinInfo.Add (TextLabel (Translate ("Name_Label")), 0, 0);
        pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.Name")), 1, 0);
        pinInfo.Add (TextLabel (Translate ("ApplicationID_Label")), 0, 1);
        var globalPinLabel = TextLabel (Translate ("GlobalPin"));
        globalPinLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedPin.GlobalPin"));
        pinInfo.Add (globalPinLabel, 1, 1);
        var pinAidLabel = TextLabel (new Binding ("Model.SelectedPin.AID"));
        // The GlobalPin label and the AID label share one cell; the inverted converter makes
        // exactly one of them visible.
        pinAidLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedPin.GlobalPin", converter: invertedBoolConverter));
        pinInfo.Add (pinAidLabel, 1, 1);
        pinInfo.Add (TextLabel (Translate ("PinID_Label")), 0, 2);
        pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.ID")), 1, 2);
        pinInfo.Add (TextLabel (Translate ("ResetPin_Label")), 0, 3);
        pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.ResetbyName")), 1, 3);
        pinInfo.Add (TextLabel (Translate ("ResetKey_Label")), 0, 4);
        pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.ResetbyCRName")), 1, 4);
        pinInfo.Add (TextLabel (Translate ("MinLength_Label")), 0, 5);
        pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.MinLen")), 1, 5);
        pinInfo.Add (TextLabel (Translate ("MaxLength_Label")), 0, 6);
        pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.MaxLen")), 1, 6);
        pinInfo.Add (TextLabel (Translate ("RetryCounter_Label")), 0, 7);
        // The retry count is bound to the model's PinStatus, not to the PinInfo itself.
        pinInfo.Add (TextLabel (new Binding ("Model.PinStatus.RetryCount")), 1, 7);

        var pinDetails = AutoGrid (1, 1);
        pinDetails.Margin = new Thickness (0, 12, 0, 0);
        pinDetails.Add (new Border { Style = StyleOf ("ContentView"), Content = pinInfo }, 0, 0);
        pinGrid.Add (pinDetails, 0, 2);
        pinScroll.Content = pinGrid;
        mainGrid.Add (pinScroll, 2, 0);

        // Details of the selected cryptographic key
        var keyScroll = new ScrollView { Orientation = ScrollOrientation.Both };
        // Shown only while a CR key is selected, in the same cell as the PIN pane.
        keyScroll.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedCrKey", converter: isNotNullConverter));
        var keyGrid = AutoGrid (3, 0);
        keyGrid.RowSpacing = 3;

        var keyHeader = TextLabel (new Binding ("Model.SelectedCrKey.Name"));
        keyHeader.Style = StyleOf ("HeaderLabel");
        keyGrid.Add (keyHeader, 0, 0);

        var keyButtons = AutoGrid (0, 2);
        keyButtons.ColumnSpacing = 6;
        keyButtons.Margin = new Thickness (0, 12, 0, 0);
        keyButtons.Add (ActionButton ("Model.IsEnabledCrKeyEnter", "EnterKey", ButtonCrKeyEnter_Clicked), 0, 0);
        keyButtons.Add (ActionButton ("Model.IsEnabledCrKeyChange", "ChangeKey", ButtonCrKeyChange_Clicked), 1, 0);
        keyGrid.Add (keyButtons, 0, 1);

        var keyInfo = AutoGrid (7, 2);
        keyInfo.RowSpacing = 3;
        keyInfo.ColumnSpacing = 6;
        keyInfo.Add (TextLabel (Translate ("Name_Label")), 0, 0);
        keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.Name")), 1, 0);
        keyInfo.Add (TextLabel (Translate ("ApplicationID_Label")), 0, 1);
        var globalKeyLabel = TextLabel (Translate ("GlobalKey"));
        globalKeyLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedCrKey.GlobalKey"));
        keyInfo.Add (globalKeyLabel, 1, 1);
        var keyAidLabel = TextLabel (new Binding ("Model.SelectedCrKey.AID"));
        // As for PINs, the global label and the AID label share one cell and only one is visible
        // at a time.
        keyAidLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedCrKey.GlobalKey", converter: invertedBoolConverter));
        keyInfo.Add (keyAidLabel, 1, 1);
        keyInfo.Add (TextLabel (Translate ("KeyID_Label")), 0, 2);
        keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.ID")), 1, 2);
        keyInfo.Add (TextLabel (Translate ("KeyDFile_Label")), 0, 3);
        // The file IDs are hex strings, such as "0013", which F0 leaves as they are: "0x0013".
        keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.KeyDFile", stringFormat: "0x{0:F0}")), 1, 3);
        keyInfo.Add (TextLabel (Translate ("KeyFile_Label")), 0, 4);
        keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.KeyFile", stringFormat: "0x{0:F0}")), 1, 4);
        keyInfo.Add (TextLabel (Translate ("KeyLength_Label")), 0, 5);
        // Key length is shown as the raw Keylen value, without formatting.
        keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.Keylen")), 1, 5);

        var keyDetails = AutoGrid (1, 1);
        keyDetails.Margin = new Thickness (0, 12, 0, 0);
        keyDetails.Add (new Border { Style = StyleOf ("ContentView"), Content = keyInfo }, 0, 0);
        keyGrid.Add (keyDetails, 0, 2);
        keyScroll.Content = keyGrid;
        mainGrid.Add (keyScroll, 2, 0);

        // Content is set last; the constructor passes it to LoadBaseLayout right after this method
        // returns.
        Content = mainGrid;
    }

    /// <summary>
    /// Item template for the list: a stack with one label bound to Name, so PIN and key items look
    /// alike. Styles are looked up each time an item is created.
    /// </summary>
    private DataTemplate CreatePinItemTemplate()
    {
        return new DataTemplate(() =>
        {
            var layout = new VerticalStackLayout { Style = FindStyle("CollectionViewMenuStack") };
            var label = new Label();
            label.SetBinding(Label.TextProperty, "Name");
            label.Style = FindStyle("CollectionViewMenuItemLabel");
            layout.Children.Add(label);
            return layout;
        });
    }

    /// <summary>
    /// Looks a style up first in the page resources, then in the application resources. It returns
    /// null when neither has the key or the value found is not a Style, and a null style leaves the
    /// control with its default look.
    /// </summary>
    private Style FindStyle(string key)
    {
        if (Resources.TryGetValue(key, out var value))
            return value as Style;
        if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out value))
            return value as Style;
        return null;
    }
}
