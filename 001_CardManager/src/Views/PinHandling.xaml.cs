using CardManager.Classes;
using CardManager.Resources.Strings;
using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui;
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
    /// Created in Init and bound through BindingContext = this, so XAML bindings reach the view
    /// model as Model.
    /// </summary>
    public PinHandlingViewModel Model { get; set; }

    /// <summary>
    /// Any failure while building the page, including a missing or unreadable PIN rule file, sends
    /// the user back to MainPage instead of leaving a half-built page.
    /// </summary>
    public PinHandling()
	{
        try
        {
            InitializeComponent();

            // Load the layout that is shared among all pages
            LoadBaseLayout(Content);

            // Init must run before BindingContext is set, so the bindings see a filled Model
            // rather than null.
            Init();

            BindingContext = this;            
        }
        catch
        {
            // Errors are handled by the mainpage.
            if (AppShell.Instance != null)
            {
                MauiProgram.ShellNavigationTo("MainPage");
            }
        }
	}

    /// <summary>
    /// Builds one picker list holding both PINs and challenge-response keys, plus the PIN rules
    /// that the popups check entered PINs against.
    /// </summary>
    protected void Init()
    {
        List<PinInfo> pinInfos = new List<PinInfo>();
        List<CRKeyInfo> crKeyInfos = new List<CRKeyInfo>();
        // The list is typed as object because the picker mixes PinInfo and CRKeyInfo; the
        // selection handler sorts them apart by their runtime type.
        List<object> tempPinInfos = new List<object>();
        DataSet pinVerifyRules = new DataSet();

        pinInfos = GlobalIni.MyGlobals.Pins;
        pinInfos = FilterPins(pinInfos, GlobalIni.MyCard);
        crKeyInfos = GlobalIni.MyGlobals.GlobalCRKeys;
        // PINs come first in the picker, then the challenge-response keys, in the order the global
        // lists hold them.
        tempPinInfos.AddRange(pinInfos);
        tempPinInfos.AddRange(crKeyInfos);

        // Path.Combine discards the assembly location if the resources path is rooted, so the
        // result depends on what GetResourcesPath returns.
        var PinVerificationPath = Path.GetFullPath(Path.Combine(Assembly.GetExecutingAssembly().Location, Util.GetResourcesPath() + @"/config/libPinVerifyRules.xml"));
        // ReadXml throws if the file is missing or malformed; the constructor's catch handles
        // that.
        pinVerifyRules.ReadXml(PinVerificationPath);

        Model = new PinHandlingViewModel()
        {
            GlobalIni = GlobalIni,
            PinAndCrKeyInfos = tempPinInfos,
            PinVerifyRules = pinVerifyRules
        };        
    }

    /// <summary>
    /// For the two card types named here, only PINs of the matching application are kept; any other
    /// card type gets every PIN. A new list is returned and the input list is left unchanged. The
    /// result can be empty if no AppName matches.
    /// </summary>
    private List<PinInfo> FilterPins(List<PinInfo> pinInfos, SmartCard myCard)
    {
        List<PinInfo> retval = new List<PinInfo>();
        string strReplaceAppName = "";

        if (myCard.getCardType() == "TCOS 4 IDLM")
        {
            strReplaceAppName = "IDKey 1.1 (736)";
        }
        else if (myCard.getCardType() == "TCOS Z-Card 4.0")
        {
            strReplaceAppName = "Z-Card 4.0";
        }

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
                if (pinInfo.AppName == strReplaceAppName)
                {
                    retval.Add(pinInfo);
                }
            }
        }

        return retval;
    }

    /// <summary>
    /// Clears the current notification, then loads the state for the chosen entry. The type check
    /// is exact, so a subclass of PinInfo or CRKeyInfo would match neither branch.
    /// </summary>
    private void SelectedPinOrCrKey_Changed(object sender, EventArgs e)
    {
        NotificationView.Dismiss();

        if (Model.SelectedPinOrCrKey.GetType() == typeof(PinInfo))
        {
            // Only one of SelectedPin and SelectedCrKey is set at a time, so the view can tell
            // which kind is active.
            Model.SelectedCrKey = null;
            Model.SelectedPin = (PinInfo)Model.SelectedPinOrCrKey;
            Model.ChangePin();
            
            if (Model.ResetByList != null)
            {
                // Puts a prompt entry at index 0, so the unlock picker starts on the prompt and
                // not on a real unlock method.
                Model.ResetByList.Insert(0, LocalizationResourceManager.Instance["UnlockPin"].ToString());
                
                // Affectation forcee: Probleme d attribution de la valeur DataBound au SelectedIndex
                PinUnlockPicker.ItemsSource = Model.ResetByList;
                // Giving the picker a new array makes it treat the source as changed, so the
                // SelectedIndex set next takes effect.
                PinUnlockPicker.ItemsSource = PinUnlockPicker.GetItemsAsArray();
                PinUnlockPicker.SelectedIndex = 0;
            }
        }
        else if (Model.SelectedPinOrCrKey.GetType() == typeof(CRKeyInfo))
        {
            Model.SelectedPin = null;
            Model.SelectedCrKey = (CRKeyInfo)Model.SelectedPinOrCrKey;
            Model.ChangeCrKey();            
        }
    }

    /// <summary>
    /// Verifies the selected PIN, on the reader's pin pad if both the settings and the card allow
    /// it, otherwise through a dialog. Nothing happens if no card is connected.
    /// </summary>
    private async void ButtonPinEnter_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.Connected)
        {
            PinPopupReturn popupResponse = null;

            if (!Model.SelectedPin.GlobalPin)
            {
                // Before submitting to the popup we need to select the appropriate AID
                GlobalIni.MyCard.SelectApplicationbyAppID(Model.SelectedPin.AID);
            }

            // Pin pad use needs both the user setting and the card's verify pin pad support.
            if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
            {
                LoginPinPadPopup popup = new LoginPinPadPopup(Model);
                this.ShowPopup(popup);

                // LoginPinPad blocks until the user finishes on the reader, so it runs off the UI
                // thread to keep the page responsive while the popup shows.
                Thread popupThread = new Thread(() =>
                {
                    popupResponse = popup.LoginPinPad();

                    // Closing the popup and showing the result touch UI elements, so they are sent
                    // back to the UI thread.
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
                    // Choosing Cancel stops here, before any popup opens; the AID selection above
                    // has already been sent.
                    if (!await DisplayAlert(Model.SelectedPin.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                        return;
                }

                LoginPopup popup = new LoginPopup(Model);
                object result = await this.ShowPopupAsync(popup);

                // The dialog's result is expected to be a PinPopupReturn; a closed popup with no
                // result passes null on to the check.
                popupResponse = (PinPopupReturn)result;
                CheckLoginResponse(popupResponse, e);
            }
        }
    }

    /// <summary>
    /// Util decides whether the outcome needs a notification; a null return means nothing is shown
    /// and the PIN state is not reloaded.
    /// </summary>
    private void CheckLoginResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        // User needs to be notified about the response
        Notification notification = Util.CheckLoginResponse(popupResponse, e);
        if (notification != null)
        {
            // The PIN state is reloaded first because that handler dismisses notifications;
            // calling it after Show would hide the new message.
            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }

    /// <summary>
    /// Changes the selected PIN. The pin pad path needs the card's modify pin pad support, unlike
    /// verify, reset and init.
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
    /// Only Cancelled is ignored here; a removed card falls through to the last branch and shows
    /// the popup's message.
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
            else if (popupResponse.Login == LoginReturn.Success)
            {
                // When the model reports a PUK file, success is reported with the PUK text instead
                // of the general one.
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
                // A PIN rule failure with no rule attached gives no notification and does not
                // reload the PIN state.
                if (popupResponse.Rule == null)
                    return;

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
                    // Every rule failure starts with the general text and a line break. Only
                    // non-digit rules with Id 1 or 2 add a specific reason; any other Id keeps
                    // just the general text.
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
                    notification = new Notification(LocalizationResourceManager.Instance["PinChange_failed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                }
            }
            else
            {
                notification = new Notification(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, popupResponse.Message);
            }

            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }

    /// <summary>
    /// Resets the retry counter after the user passes a PIN check. The pin pad path is gated on
    /// verify support and uses the login popup.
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

    private void CheckResetCountResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse != null)
        {
            Notification notification = null;

            // Both a cancel and a removed card end silently, with no notification and no reload.
            if (popupResponse.Login == LoginReturn.Cancelled || popupResponse.Login == LoginReturn.CardRemoved)
            {
                return;
            }
            else if (popupResponse.Login == LoginReturn.Success)
            { 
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
                    notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, strMessage);
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinNotInitialized)
                {
                    // An uninitialised PIN is shown here with the unknown-error text, not the
                    // not-initialised text used by PIN change.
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
                notification = new Notification(LocalizationResourceManager.Instance["ResetRetryCounterFail_Message"].ToString(), true, NotificationType.Fail, popupResponse.Message);
            }

            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }
    /// <summary>
    /// Initialises the selected PIN. The pin pad path is gated on verify pin pad support.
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
                    // InitPinPinPad blocks on the reader, so it runs on its own thread like the
                    // other pin pad flows.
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
            else if (popupResponse.Login == LoginReturn.Success)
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
                    // Unlike the other branches, the rule text becomes the notification's title
                    // and no separate failure title is given.
                    notification = new Notification(strMessage, true, NotificationType.Fail);
                }
                else if (popupResponse.Rule.Value == PinVerifyReturn.PinNotInitialized)
                {
                    // As with reset, an uninitialised PIN is reported with the unknown-error text.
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
                // Any other outcome, such as a card error, shows the message that the popup
                // returned as the detail.
                notification = new Notification(LocalizationResourceManager.Instance["InitializePinFail_Message"].ToString(), true, NotificationType.Fail, popupResponse.Message);
            }

            // The PIN state is reloaded before the notification is shown, for the same reason as
            // in the verify flow.
            SelectedPinOrCrKey_Changed(this, e);
            NotificationView.Show(notification);
        }
    }
}
