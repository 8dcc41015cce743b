/*
 * Shows a certificate's details in a popup bound to itself, and closes when OK is clicked.
 */
using CommunityToolkit.Maui.Views;


namespace CardManager.Views.Popups;
public partial class CertPopup : BasePopup
{
    public Classes.CertInfo Cert {get; set; }
    public CertPopup(Classes.CertInfo certInfo)
    {
        InitializeComponent();
        Cert = certInfo;
        // Cert is set first because it raises no change notification, so bindings read it when the
        // context is assigned.
        BindingContext = this;
    }

    void ButtonOk_Clicked(object sender, EventArgs e)
    {
        Close();
    }
}
