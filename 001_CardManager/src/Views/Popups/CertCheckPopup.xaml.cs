/*
 * Shows a popup that reports three checks on one X.509 certificate: whether the current time falls
 * in its validity window, whether a chain builds without revocation lookup, and, if enabled,
 * whether it builds with online revocation checking. The constructor stores the certificate and
 * flag, runs Check once and then binds the view to itself, so results are computed only at
 * construction. Each check sets a label's text, a colour from the application resources "Success",
 * "Warning" or "Fail", and a tooltip with localized text plus chain status details. One X509Chain
 * instance is rebuilt for each chain check, so later builds overwrite the policy fields they rely
 * on.
 */
namespace CardManager.Views.Popups;

public partial class CertCheckPopup : Popup
{
	public System.Security.Cryptography.X509Certificates.X509Certificate2 Cert { get; set; }
	public bool OnlineCheck { get; set; }

	/// <summary>
	/// Cert and OnlineCheck must be assigned before Check runs, because Check reads both; a null
	/// certificate throws at its first property access.
	/// </summary>
	public CertCheckPopup(System.Security.Cryptography.X509Certificates.X509Certificate2 c, bool oc)
	{
		InitializeComponent();
		Cert = c;
		OnlineCheck = oc;
		Check();
		this.BindingContext = this;
	}

	void ButtonOk_Clicked(object sender, EventArgs e) { Close(); }

	void Check()
	{
		// Both bounds are inclusive and compared in local time: with NotAfter at 12:00, a check at
		// exactly 12:00 still shows OK.
		if (DateTime.Now >= Cert.NotBefore && DateTime.Now <= Cert.NotAfter)
		{
			// TryGetValue leaves val null when the key is missing, and "as Color" also yields null
			// when the resource has another type, so the label then gets no colour.
			Application.Current.Resources.TryGetValue("Success", out object val);
			DateCheckResult.TextColor = val as Color;
			DateCheckResult.Text = LocalizationResourceManager.Instance["OK"].ToString();
			ToolTipProperties.SetText(DateCheckResult, LocalizationResourceManager.Instance["CertificateValidityOK"].ToString());
		}
		else
		{
			Application.Current.Resources.TryGetValue("Fail", out object val);
			DateCheckResult.TextColor = val as Color;
			DateCheckResult.Text = LocalizationResourceManager.Instance["NotOK"].ToString();
			ToolTipProperties.SetText(DateCheckResult, LocalizationResourceManager.Instance["CertificateValidityNotOK"].ToString());
		}

		System.Text.StringBuilder stringBuilder;
		// Passing true makes the chain use the machine context.
		System.Security.Cryptography.X509Certificates.X509Chain chain = new(true);
		chain.ChainPolicy.RevocationMode = System.Security.Cryptography.X509Certificates.X509RevocationMode.NoCheck;
		chain.ChainPolicy.RevocationFlag = System.Security.Cryptography.X509Certificates.X509RevocationFlag.EntireChain;
		chain.ChainPolicy.VerificationTime = DateTime.Now;
		// First attempt requires a trusted root and skips revocation, so it needs no network
		// access.
		if (chain.Build(Cert))
		{
			Application.Current.Resources.TryGetValue("Success", out object val);
			OfflineCheckResult.TextColor = val as Color;
			OfflineCheckResult.Text = LocalizationResourceManager.Instance["OK"].ToString();
			stringBuilder = new System.Text.StringBuilder();
			stringBuilder.Append(LocalizationResourceManager.Instance["OfflineCheckSuccessful"].ToString());
			foreach (System.Security.Cryptography.X509Certificates.X509ChainStatus status in chain.ChainStatus)
			{
				stringBuilder.Append(Environment.NewLine);
				stringBuilder.Append(status.StatusInformation);
			}
		}
		else
		{
			// The retry adds AllowUnknownCertificateAuthority, so a chain ending in an untrusted
			// root still builds and is reported as a warning rather than a failure.
			chain.ChainPolicy.RevocationMode = System.Security.Cryptography.X509Certificates.X509RevocationMode.NoCheck;
			chain.ChainPolicy.RevocationFlag = System.Security.Cryptography.X509Certificates.X509RevocationFlag.EntireChain;
			chain.ChainPolicy.VerificationFlags = System.Security.Cryptography.X509Certificates.X509VerificationFlags.AllowUnknownCertificateAuthority;
			chain.ChainPolicy.VerificationTime = DateTime.Now;
			chain.ChainPolicy.UrlRetrievalTimeout = new TimeSpan(0, 0, 10);
			bool test = chain.Build(Cert);
			stringBuilder = new System.Text.StringBuilder();
			if (test)
			{
				Application.Current.Resources.TryGetValue("Warning", out object val);
				OfflineCheckResult.TextColor = val as Color;
				OfflineCheckResult.Text = LocalizationResourceManager.Instance["OKNoCA"].ToString();
				stringBuilder.Append(LocalizationResourceManager.Instance["OfflineCheckSuccessfulNoCA"].ToString());
				foreach (System.Security.Cryptography.X509Certificates.X509ChainStatus status in chain.ChainStatus)
				{
					stringBuilder.Append(Environment.NewLine);
					stringBuilder.Append(status.StatusInformation);
				}
			}
			else
			{
				Application.Current.Resources.TryGetValue("Fail", out object val);
				OfflineCheckResult.TextColor = val as Color;
				OfflineCheckResult.Text = LocalizationResourceManager.Instance["NotOK"].ToString();
				stringBuilder.Append(LocalizationResourceManager.Instance["OfflineCheckFailed"].ToString());
				foreach (System.Security.Cryptography.X509Certificates.X509ChainStatus status in chain.ChainStatus)
				{
					stringBuilder.Append(Environment.NewLine);
					stringBuilder.Append(status.StatusInformation);
				}
			}
		}
		// Every branch above assigns stringBuilder, so the tooltip always gets one of the three
		// messages followed by any status lines.
		ToolTipProperties.SetText(OfflineCheckResult, stringBuilder.ToString());

		stringBuilder = new System.Text.StringBuilder();
		if (OnlineCheck)
		{
			chain.ChainPolicy.RevocationMode = System.Security.Cryptography.X509Certificates.X509RevocationMode.Online;
			chain.ChainPolicy.RevocationFlag = System.Security.Cryptography.X509Certificates.X509RevocationFlag.EntireChain;
			// NoFlag clears the AllowUnknownCertificateAuthority flag the retry may have set, so
			// an untrusted root fails this check even when the offline step accepted it.
			chain.ChainPolicy.VerificationFlags = System.Security.Cryptography.X509Certificates.X509VerificationFlags.NoFlag;
			chain.ChainPolicy.VerificationTime = DateTime.Now;
			// Revocation data is fetched here with a 10 second retrieval timeout, and the
			// constructor does not return until this build finishes.
			chain.ChainPolicy.UrlRetrievalTimeout = new TimeSpan(0, 0, 10);
			if (chain.Build(Cert))
			{
				Application.Current.Resources.TryGetValue("Success", out object val);
				OnlineCheckResult.TextColor = val as Color;
				OnlineCheckResult.Text = LocalizationResourceManager.Instance["OK"].ToString();
				stringBuilder.Append(LocalizationResourceManager.Instance["OnlineCheckSuccessful"].ToString());
				foreach (System.Security.Cryptography.X509Certificates.X509ChainStatus status in chain.ChainStatus)
				{
					stringBuilder.Append(Environment.NewLine);
					stringBuilder.Append(status.StatusInformation);
				}
			}
			else
			{
				Application.Current.Resources.TryGetValue("Fail", out object val);
				OnlineCheckResult.TextColor = val as Color;
				OnlineCheckResult.Text = LocalizationResourceManager.Instance["NotOK"].ToString();
				stringBuilder.Append(LocalizationResourceManager.Instance["OnlineCheckFailed"].ToString());
				// On failure the details are gathered per chain element instead of from
				// ChainStatus, one line per status giving the flag name followed by its
				// description in parentheses; elements with no status add nothing.
				foreach (System.Security.Cryptography.X509Certificates.X509ChainElement chainElement in chain.ChainElements)
				{
					if (chainElement.ChainElementStatus.Length != 0)
					{
						for (int idx = 0; idx < chainElement.ChainElementStatus.Length; idx++)
						{
							stringBuilder.Append(Environment.NewLine);
							stringBuilder.Append(chainElement.ChainElementStatus[idx].Status.ToString() + " (" + chainElement.ChainElementStatus[idx].StatusInformation + ")");
						}
					}
				}
			}
		}
		else
		{
			// With online checking turned off, the result is shown in the warning colour, not as a
			// failure.
			Application.Current.Resources.TryGetValue("Warning", out object val);
			OnlineCheckResult.TextColor = val as Color;
			OnlineCheckResult.Text = LocalizationResourceManager.Instance["deactivated"].ToString();
			stringBuilder.Append(LocalizationResourceManager.Instance["OnlineCheckDeactivated"].ToString());
		}
		ToolTipProperties.SetText(OnlineCheckResult, stringBuilder.ToString());
	}
}
