namespace CardManager.Classes;

public static partial class Util
{
    /// <summary>
    /// The notification for the result of a PIN entry (LoginPopup, LoginPinPadPopup): success, or failure with the tries
    /// left (63Cx), "Locked" (6983) or the status word. Null when there is nothing to tell: no result, cancelled, or the
    /// card was taken out.
    /// </summary>
    public static Notification CheckLoginResponse(PinPopupReturn popupResponse, EventArgs e = null)
    {
        if (popupResponse == null || popupResponse.Login == LoginReturn.Cancelled || popupResponse.Login == LoginReturn.CardRemoved)
            return null;
        if (popupResponse.Login == LoginReturn.LoggedIn)
            return new Notification(LocalizationResourceManager.Instance["AuthenticationSuccessful"].ToString(), true, NotificationType.Success);
        string detail = popupResponse.Message switch
        {
            ['6', '3', 'C', char left] => LocalizationResourceManager.Instance["RetryCounter_Label"] + ": " + left,
            "6983" => LocalizationResourceManager.Instance["Locked"].ToString(),
            _ => popupResponse.Message
        };
        return new Notification(LocalizationResourceManager.Instance["AuthenticationFailed"].ToString(), true, NotificationType.Fail, detail);
    }
}
