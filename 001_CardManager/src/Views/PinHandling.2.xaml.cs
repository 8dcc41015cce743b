using CardManager.Classes;
using CardManager.ViewModels;
using CommunityToolkit.Maui.Views;
using Microsoft.Maui.Controls;
using Microsoft.Maui.Layouts;
using libSmartCard.Utility;
using System;
using System.Threading;
using Microsoft.UI.Xaml;
using CardManager.Views.Popups;
using static Microsoft.Maui.ApplicationModel.Permissions;
using BasePage = CardManager.Classes.BasePage;

namespace CardManager.Views;

public partial class PinHandling : BasePage
{
	public PinHandlingViewModel Model { get; set; }

    private async void PickerPinUnlock_Changed(object sender, EventArgs e)
    {
        Picker selector = (Picker)sender;
        int itemIndex = selector.SelectedIndex;
        // Resetting to index 0 right away puts the picker back on its caption entry, so the same
        // reset option can be chosen again and fires this handler anew. The chosen index is read
        // first because the reset itself raises this handler again with index 0, which returns
        // below.
        selector.SelectedIndex = 0;

        string resetByName;

        // Index 0 is a caption and -1 means nothing is selected, so only indexes of 1 or more name
        // a reset method.
        if (itemIndex > 0) //vermeide falschen Value (-1). Außerdem Index 0 ausschließen, weil als Text verwendet ("Unlock with"/"Entsperren mit")
        {
            resetByName = (string)selector.ItemsSource[itemIndex]; //ItemsSource ist ok, da Ddd reinen Text auflistet.
        }
        else
        {
            return; //Wenn 0 gewählt, dann war es nur der Default-Eintrag.
        }

        if (GlobalIni.MyCard is not null && GlobalIni.MyCard.Connected)
        {
            // The chosen caption is matched against the selected PIN's key name first and its
            // reset PIN name second. If it matches neither, nothing happens.
            if (Model.SelectedPin.ResetbyCRName == resetByName)
            {

                // The reset key must be authenticated before the reset popup is shown. Any result
                // other than Success or Cancelled ends here with a failure notification.
                AuthenticateCRPopup popup = new AuthenticateCRPopup(Model, useResetCR: true);         //Für Unblock: Card-Reset-Auth
                PinPopupReturn popupResponse = (PinPopupReturn)await this.ShowPopupAsync(popup);

                if (popupResponse == null || popupResponse.Login == LoginReturn.Cancelled)
                {
                    return;
                }
                else if (popupResponse.Login == LoginReturn.Success) //Abfrage aufgrund Pop-Up-Anzeige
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

                PinPopupReturn response = (PinPopupReturn)await this.ShowPopupAsync(resetPopup);
                if (response == null || response.Login == LoginReturn.Cancelled) //Abfrage aufgrund Pop-Up-Anzeige
                {
                }
                else
                {

                    Notification notification = null;

                    if (response.Login == LoginReturn.Success) //Abfrage aufgrund Pop-Up-Anzeige
                    {
                        notification = new(LocalizationResourceManager.Instance["UnlockPinSuccess_Message"].ToString(), true, NotificationType.Success, null);
                    }
                    else
                    {
                        notification = new(LocalizationResourceManager.Instance["UnlockPinFail_Message"].ToString(), true, NotificationType.Fail, null);
                    }
                    // This refreshes the selected PIN's display, so a changed counter or state
                    // shows up before the notification.
                    SelectedPinOrCrKey_Changed(this, e);
                    NotificationView.Show(notification);
                }
            }
            else if (Model.SelectedPin.ResetbyName == resetByName)
            {
                PinPopupReturn popupResponse = null;

                // Global PINs need no application selection. Any other PIN's application must be
                // selected on the card before the reset talks to it.
                if (Model.SelectedPin.GlobalPin == false) //Bei Globalen PINs keine Applikationswahl notwendig.
                    GlobalIni.MyCard.SelectApplicationbyAppID(Model.SelectedPin.AID);

                if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
                {
                    ResetPinPinPadPopup popup = new ResetPinPinPadPopup(Model);
                    // The popup is shown without awaiting it, so it stays open while the worker
                    // thread waits for input on the card reader's pin pad.
                    this.ShowPopup(popup);

                    // The pin pad call blocks until the user finishes on the device, so it runs
                    // off the UI thread to keep the page responsive.
                    Thread workerThread = new Thread(ctx =>
                    {
                        popupResponse = popup.ResetPinPinPad();

                        // The popup close and the notification touch UI elements, so they are sent
                        // back to the dispatcher instead of running on the worker thread.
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
                    // For these PINs the user is advised to use a pin pad and may cancel. Choosing
                    // OK continues with entry on screen.
                    if (Model.SelectedPin.isSigG) //Bei reinen Lesegeräten muss das Gerät selbst die PIN abfragen.
                    {
                        if (!await DisplayAlert(Model.SelectedPin.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                        {
                            return;
                        }
                    }
                    PinInfo pinInfo = Model.GetPinInfoByName(resetByName);
                    // If the reset PIN is not found by name, the length limits fall back to 6
                    // through 24.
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
    /// Only a popup result that is not null, Cancelled or CardRemoved leads to a refresh and a
    /// notification. A PinVerifyError without a Rule also returns with no notification.
    /// </summary>
    private void CheckPinResetResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse == null)
        {
            return;
        }

        Notification notification = null;

        // Cancelling or removing the card is not reported as a failure, and the display is not
        // refreshed.
        if (popupResponse.Login == LoginReturn.Cancelled || popupResponse.Login == LoginReturn.CardRemoved) //Abbruch abfangen.
        {   
            return;
        }
        else if (popupResponse.Login == LoginReturn.Success)
        {
            notification = new(LocalizationResourceManager.Instance["ChangeSuccessful"].ToString(), true, NotificationType.Success, null);
            
        }
        else if (popupResponse.Login == LoginReturn.PinVerifyError)
        {
            if (popupResponse.Rule == null)
                return;

            switch (popupResponse.Rule.Value)
            {
                // A PinVerifyError that carries a Success rule leaves the notification null, which
                // is passed on to NotificationView.Show as it is.
                case PinVerifyReturn.Success:
                    break;
                case PinVerifyReturn.TooShort:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooShort_Message"].ToString());
                    break;
                case PinVerifyReturn.TooLong:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleTooLong_Message"].ToString());
                    break;
                case PinVerifyReturn.PinRuleError:
                    String msg = LocalizationResourceManager.Instance["PinRuleRuledOut_Message"].ToString() + "\n";
                    // The rule-specific text is added only when a rule type is set. Ids other than
                    // 1 and 2 get the general message alone.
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
                case PinVerifyReturn.Error:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                    break;
                case PinVerifyReturn.Cancel:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                    break;
                case PinVerifyReturn.NoRules:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleNoRules_Message"].ToString());
                    break;
                case PinVerifyReturn.WrongFormat:
                    notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, LocalizationResourceManager.Instance["PinRuleUnknownError_Message"].ToString());
                    break;
                default:
                    break;
            }
        }
        else
        {
            // Any other login result shows the message the popup returned as the notification
            // detail.
            notification = new(LocalizationResourceManager.Instance["ChangeFailed"].ToString(), true, NotificationType.Fail, popupResponse.Message);
        }


        SelectedPinOrCrKey_Changed(this, e); //Aufruf um Zähler zu aktualisieren.
        NotificationView.Show(notification);
    }

    private async void ButtonCrKeyEnter_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard is not null && GlobalIni.MyCard.Connected)
        {
            // useResetCR false authenticates with the selected key itself, not with the key used
            // for unlocking.
            AuthenticateCRPopup popup = new AuthenticateCRPopup(Model, useResetCR: false); 
            PinPopupReturn popupResponse = (PinPopupReturn)await this.ShowPopupAsync(popup);
            CheckCrKeyEnterResponse(popupResponse, e);
        }
    }

    private void CheckCrKeyEnterResponse(PinPopupReturn popupResponse, EventArgs e)
    {
        if (popupResponse == null)
        {
            return;
        }

        Notification notification = null;

        // As with PIN reset, cancelling or removing the card ends without a notification or
        // refresh.
        if (popupResponse.Login == LoginReturn.Cancelled || popupResponse.Login == LoginReturn.CardRemoved) //Abbruch abfangen.
        {
            return;
        }
        else if (popupResponse.Login == LoginReturn.Success) //Abfrage aufgrund Pop-Up-Anzeige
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

    private async void ButtonCrKeyChange_Clicked(object sender, EventArgs e)
    {
        if (GlobalIni.MyCard is not null && GlobalIni.MyCard.Connected)
        {
            // The key can only be changed after it has been authenticated in the same flow. The
            // change popup is reached only on Success.
            AuthenticateCRPopup authCRPopup = new AuthenticateCRPopup(Model, useResetCR: false);
            PinPopupReturn popupResponse = (PinPopupReturn)await this.ShowPopupAsync(authCRPopup);

            if (popupResponse == null || popupResponse.Login == LoginReturn.Cancelled)
            {
                return;
            }
            else if (popupResponse.Login == LoginReturn.Success) //Abfrage aufgrund Pop-Up-Anzeige
            { }
            else
            {
                Notification notification = new(LocalizationResourceManager.Instance["AuthenticationFailed"].ToString(), true, NotificationType.Fail, null);
                NotificationView.Show(notification);
                return; //Return sorgt dafür, dass es nicht weitergeht.
            }

            ChangeCrKeyPopup popup = new ChangeCrKeyPopup(Model);
            // This popup returns a bool, unlike the other popups that return PinPopupReturn. A
            // null result would make this unboxing throw.
            bool returnObject = (bool)await this.ShowPopupAsync(popup);
            CheckCrKeyChangeResponse(returnObject, e);
        }
    }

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
        // The handler is added on appearing and removed on disappearing, so it is attached only
        // while the page is shown and is never added twice.
        SizeChanged += OnPageSizeChanged;
    }

    protected override void OnDisappearing()
    {
        base.OnDisappearing();
        SizeChanged -= OnPageSizeChanged;
    }
    private void OnPageSizeChanged(object sender, System.EventArgs e)
    {
        // The activity indicator's width follows the page width whenever the page is resized.
        if(PageActivityIndicator != null)
            PageActivityIndicator.SetWidth(this.Width);
    }

}
