/*
 * Shows a popup that collects subject name fields, key usage and extended key usage choices for a
 * key on a smart card, then builds a PKCS#10 certificate request or a self-signed X.509
 * certificate and has the card sign it. The constructor reads an XML configuration into attribute
 * arrays, PushAttributes turns those arrays into entries and check boxes, and
 * NameAttribute_Changed disables the generate button while a mandatory name is empty. On generate,
 * the controls' current values are encoded with the ASN.1 helpers, hashed with SHA-256 and signed
 * on the card inside a transaction. The result goes back to the caller through Close as a
 * RequestPopupReturn.
 */
using CardManager.Classes;
using Microsoft.Maui;
using Microsoft.Maui.Controls;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using libASN1;
using libPCSC;
using libSmartCard;


namespace CardManager.Views.Popups;

[XamlCompilation(XamlCompilationOptions.Compile)]
public partial class RequestPopup : BasePopup
{
	#region ...variables..

	/// <summary>
	/// Card that holds the key; every signing call and every public key read goes through it.
	/// </summary>
	public SmartCard MyCard { get; set; }

	/// <summary>
	/// Describes the key being certified: its application id, key reference, sizes, PIN and whether
	/// the decrypt path is used for signing.
	/// </summary>
	public KeyInfo KeyInfo { get; set; }

	/// <summary>
	/// Passed unchanged to DataSet.ReadXml, so it names the XML configuration source rather than
	/// holding its text.
	/// </summary>
	public string Config { get; set; }

	/// <summary>
	/// True builds a certificate request and false builds a self-signed certificate;
	/// ButtonGenerate_Clicked branches on this.
	/// </summary>
	public bool BCreateCSR { get; set; }

	/// <summary>
	/// These auto-properties raise no change notification, so the UI shows the values they hold
	/// when the constructor sets BindingContext.
	/// </summary>
	public bool IsVisibleOutputFormat { get; set; }

	public bool IsVisibleKeyUsage { get; set; }

	public bool IsVisibleExtendedKeyUsage { get; set; }

	/// <summary>
	/// Filled by ReadConfig, one entry per configured row, and read by PushAttributes to build the
	/// controls.
	/// </summary>
	private NameAttribute[] MyNameAttributes = null;

	private KeyUsageAttribute[] MyKeyUsageAttributes = null;

	private ExtendedKeyUsageAttribute[] MyExtendedKeyUsageAttributes = null;

	//needed to check public key - not changeable
	private string CurrentPublicKey;

	/// <summary>
	/// One Entry per configured name attribute, hidden or not. Each Entry's BindingContext is a
	/// NameAttributeBinding, which validation and encoding cast back.
	/// </summary>
	private List<Entry> NameAttributeEntries = new List<Entry>();

	/// <summary>
	/// Each check box carries its KeyUsageAttribute as BindingContext, so the checked state can be
	/// mapped back to a bit number.
	/// </summary>
	private List<CheckBox> KeyUsageAttributeCheckBoxes = new List<CheckBox>();

	private List<CheckBox> ExtendedKeyUsageAttributeCheckBoxes = new List<CheckBox>();

	/// <summary>
	/// Starts with the configured request attributes from ReadConfig. Each generate call appends to
	/// it: a request extension for a CSR, or the usage extensions for a certificate.
	/// </summary>
	private List<asn1> ReqAttributes = new List<asn1>();

	/// <summary>
	/// Supplies the ini data and the owner page that the PIN login for a signature card needs.
	/// </summary>
	private Personal MyParent;
	#endregion

	#region ...ctor...
	/// <summary>
	/// The order of calls matters: ReadConfig fills the arrays that PushAttributes turns into
	/// controls, and NameAttribute_Changed needs those controls to set the initial button state.
	/// ReadConfig rethrows configuration errors, so construction fails on a bad file.
	/// </summary>
	public RequestPopup(SmartCard s, KeyInfo k, string config, bool bCreateCSR, Personal myParent)
    {
		InitializeComponent();
		MyCard = s;
		KeyInfo = k;
		Config = config;
		BCreateCSR = bCreateCSR;
		if (bCreateCSR)
		{
			Title.Text = "CreateCSR";
		}
		else
		{

			// The certificate title adds a localized explanation below, separated by a blank line.
			Title.Text = "CreateCRT" + "\n" + "\n" + LocalizationResourceManager.Instance["CreateCRTInfo_Message"].ToString();
		}
		// ReadConfig may still hide the format choice when only one output format is configured.
		IsVisibleOutputFormat = bCreateCSR;
		
		// Both flags start hidden; PushAttributes turns them on once the attribute arrays exist.
		IsVisibleKeyUsage = false;
		IsVisibleExtendedKeyUsage = false;
		MyParent = myParent;
		ReadConfig();
		PushAttributes();
		// Called with null arguments only to mark the mandatory fields and set the generate
		// button's state before any typing.
		NameAttribute_Changed(this, null);
		// bind UI to properties in this class
		this.BindingContext = this;

	}

	#endregion

	#region ...Events...
	/// <summary>
	/// Keeps the public key display read-only. Any edit is replaced by CurrentPublicKey. That
	/// assignment raises this event again with the stored text, and the second check then returns,
	/// so the reset does not loop.
	/// </summary>
	private void PublicKeyEditor_TextChanged(object sender, TextChangedEventArgs e)
	{
		Editor MyEditor = (Editor)sender;

		string oldValue = e.OldTextValue;
		string newValue = e.NewTextValue;

		if (oldValue == newValue)
		{
			return;
		}

		if (newValue == CurrentPublicKey)
		{
			return;
		}
		else
		{
			//change not allowed
			MyEditor.Text = CurrentPublicKey;
		}
	}

	private void ButtonGenerate_Clicked(Object sender, EventArgs e)
	{

		// The key type decides both the public key encoding and whether the RSA or the ECDSA
		// signing path is used.
		bool bIsECC = KeyManager.IsECCKey(MyCard, KeyInfo);

		if (BCreateCSR)
		{
			byte[] csr = GenerateCSR(bIsECC);

			// A CSR that could not be made (null) is handed on as it is.
			if (RbPEM.IsChecked && csr != null)
			{
				csr = GeneratePEM(csr);
			}

			// Close the popup and pass the CSR to Personal.cs
			RequestPopupReturn Res = new RequestPopupReturn();
			Res.Csr = csr;
			Res.IsPem = RbPEM.IsChecked;
			Close(Res);
		}
		else
		{
			byte[] cert = GenerateCertificate(bIsECC);
			// As with a CSR, a certificate that could not be made is handed on as null.
			if (cert == null)
			{
				// An empty return object, as opposed to the null from cancel, tells the caller
				// that generate was pressed but produced nothing.
				Close(new RequestPopupReturn());
				return;
			}
			// When a C:\Temp folder exists, the raw certificate bytes are also written there as
			// CertErr.crt before they are parsed.
			if (Directory.Exists("C:\\Temp"))
			{
				File.WriteAllBytes("C:\\Temp\\CertErr.crt", cert);
			}
			// X509Certificate2 parses the DER bytes and throws if the encoding is malformed.
			X509Certificate2 MyCert = new X509Certificate2(cert);
			RequestPopupReturn Res = new RequestPopupReturn();
			Res.Cert = MyCert;
			Close(Res);

		}
	}

	private void ButtonCancel_Clicked(Object sender, EventArgs e)
	{
		// A null result is how the caller can tell a cancel from a generate.
		RequestPopupReturn Res = null;
		Close(Res);
	}

	private void Entry_Focused(object sender, FocusEventArgs e)
	{
		// Assumes the Entry sits directly inside a Border, which PushAttributes arranges for every
		// entry it creates.
		Border myBorder = e.VisualElement.Parent as Border;
		Application.Current.Resources.TryGetValue("EntryBorderFocused", out object value);
		myBorder.Style = value as Microsoft.Maui.Controls.Style;
	}

	private void Entry_Unfocused(object sender, FocusEventArgs e)
	{
		// Leaving a field re-runs validation, which replaces the focused style with the right or
		// wrong border style.
		NameAttribute_Changed(sender, null);
	}

	/// <summary>
	/// Re-checks every entry on each change, not only the sender. A mandatory entry that is null or
	/// empty gets the wrong style and disables the button; all other entries get the right style.
	/// Hidden entries count too, so an empty mandatory field that is not displayed and has no
	/// default keeps the button disabled.
	/// </summary>
	private void NameAttribute_Changed(object sender, TextChangedEventArgs e)
	{

		bool bButtonGenerateEnabled = true;

		foreach (Entry en in NameAttributeEntries)
		{
			NameAttributeBinding nab = (NameAttributeBinding)en.BindingContext;
			if (nab.Mandatory)
			{
				if (en.Text == null || en.Text.Length <= 0)
				{
					bButtonGenerateEnabled = false;
					Border myBorder = en.Parent as Border;
					if (myBorder != null)
					{
						Application.Current.Resources.TryGetValue("EntryBorderWrong", out object value);
						myBorder.Style = value as Microsoft.Maui.Controls.Style;
					}

					// Skips the right style below so the wrong style stays on this entry.
					continue;

				}
			}

			Border MyBorder = en.Parent as Border;
			if (MyBorder != null)
			{
				Application.Current.Resources.TryGetValue("EntryBorderRight", out object value);
				MyBorder.Style = value as Microsoft.Maui.Controls.Style;
			}
		}

		if (bButtonGenerateEnabled == true)
		{
			GenerateButton.IsEnabled = true;
		}
		else
		{
			GenerateButton.IsEnabled = false;
		}

	}
	#endregion

	#region ...Private functions...
	/// <summary>
	/// DataSet.ReadXml maps each repeated element to a table row and its attributes or child
	/// elements to columns. The tables Name, KeyUsage and ExtendedKeyUsage are read directly.
	/// OutputFormat must exist and RequestAttribute is optional. A row that lacks a required value
	/// throws, so one bad row rejects the whole configuration.
	/// </summary>
	private void ReadConfig()
	{
		List<NameAttribute> MyNameAttributesTmp = new List<NameAttribute>();
		List<KeyUsageAttribute> MyKeyUsageAttributesTmp = new List<KeyUsageAttribute>();
		List<ExtendedKeyUsageAttribute> MyExtendedKeyUsageAttributesTmp = new List<ExtendedKeyUsageAttribute>();

		try
		{
			DataSet ds = new DataSet();
			ds.ReadXml(Config);

			foreach (DataRow dr in ds.Tables["Name"].Rows)
			{
				string oid = null;
				string name = null;
				string caption = null;
				string defaultValue = null;
				string mandatory = null;
				string displayed = null;

				// A value counts only if its column exists and the cell is not DBNull; otherwise
				// it stays null and is caught by the check below.
				if (dr.Table.Columns.Contains("oid"))
				{
					if (dr["oid"] != DBNull.Value)
					{
						oid = (string)dr["oid"];
					}
				}
				if (dr.Table.Columns.Contains("name"))
				{
					if (dr["name"] != DBNull.Value)
					{
						name = (string)dr["name"];
					}
				}
				if (dr.Table.Columns.Contains("caption"))
				{
					if (dr["caption"] != DBNull.Value)
					{
						caption = (string)dr["caption"];
					}
				}

				if (dr.Table.Columns.Contains("mandatory"))
				{
					if (dr["mandatory"] != DBNull.Value)
					{
						mandatory = (string)dr["mandatory"];
					}
				}
				if (dr.Table.Columns.Contains("displayed"))
				{
					if (dr["displayed"] != DBNull.Value)
					{
						displayed = (string)dr["displayed"];
					}
				}
				// defaultValue is the only optional name column and is left out of the check that
				// follows.
				if (dr.Table.Columns.Contains("defaultValue"))
				{
					if (dr["defaultValue"] != DBNull.Value)
					{
						defaultValue = (string)dr["defaultValue"];
					}
				}

				if (oid == null || name == null || caption == null || mandatory == null || displayed == null)
				{
					throw new Exception("Name Konfiguration fehlerhaft!");

				}
				// The yes/no strings are passed as they are; NameAttribute turns them into the
				// boolean Mandatory and Displayed used later.
				NameAttribute na = new NameAttribute(oid, name, caption, defaultValue, mandatory, displayed);
				MyNameAttributesTmp.Add(na);
			}
			MyNameAttributes = MyNameAttributesTmp.ToArray();

			foreach (DataRow dr in ds.Tables["KeyUsage"].Rows)
			{
				string name = null;
				string caption = null;
				string selected = null;
				string bit = null;
				string displayed = null;

				if (dr.Table.Columns.Contains("bit"))
				{
					if (dr["bit"] != DBNull.Value)
					{
						bit = (string)dr["bit"];
					}
				}
				if (dr.Table.Columns.Contains("name"))
				{
					if (dr["name"] != DBNull.Value)
					{
						name = (string)dr["name"];
					}
				}
				if (dr.Table.Columns.Contains("caption"))
				{
					if (dr["caption"] != DBNull.Value)
					{
						caption = (string)dr["caption"];
					}
				}
				if (dr.Table.Columns.Contains("selected"))
				{
					if (dr["selected"] != DBNull.Value)
					{
						selected = (string)dr["selected"];
					}
				}
				if (dr.Table.Columns.Contains("displayed"))
				{
					if (dr["displayed"] != DBNull.Value)
					{
						displayed = (string)dr["displayed"];
					}
				}

				if (bit == null || name == null || caption == null || selected == null || displayed == null)
				{
					throw new Exception("KeyUsage Konfiguration fehlerhaft !");
				}
				KeyUsageAttribute ka = new KeyUsageAttribute(bit, name, caption, selected, displayed);
				MyKeyUsageAttributesTmp.Add(ka);
			}
			MyKeyUsageAttributes = MyKeyUsageAttributesTmp.ToArray();


			foreach (DataRow dr in ds.Tables["ExtendedKeyUsage"].Rows)
			{
				string oid = null;
				string name = null;
				string caption = null;
				string displayed = null;
				string selected = null;

				if (dr.Table.Columns.Contains("oid"))
				{
					if (dr["oid"] != DBNull.Value)
					{
						oid = (string)dr["oid"];
					}
				}
				if (dr.Table.Columns.Contains("name"))
				{
					if (dr["name"] != DBNull.Value)
					{
						name = (string)dr["name"];
					}
				}
				if (dr.Table.Columns.Contains("caption"))
				{
					if (dr["caption"] != DBNull.Value)
					{
						caption = (string)dr["caption"];
					}
				}
				if (dr.Table.Columns.Contains("displayed"))
				{
					if (dr["displayed"] != DBNull.Value)
					{
						displayed = (string)dr["displayed"];
					}
				}
				if (dr.Table.Columns.Contains("selected"))
				{
					if (dr["selected"] != DBNull.Value)
					{
						selected = (string)dr["selected"];
					}
				}


				if (name == null || caption == null || oid == null || displayed == null || selected == null)
				{
					throw new Exception("ExtendedKeyUsage Konfiguration fehlerhaft!");
				}
				ExtendedKeyUsageAttribute eka = new ExtendedKeyUsageAttribute(oid, name, caption, selected, displayed);
				MyExtendedKeyUsageAttributesTmp.Add(eka);
			}
			MyExtendedKeyUsageAttributes = MyExtendedKeyUsageAttributesTmp.ToArray();

			// Each format counts only if its row also carries a caption, which becomes the radio
			// button's tooltip.
			bool bDERFound = false;
			bool bPEMFound = false;

			if (!ds.Tables.Contains("OutputFormat"))
			{
				throw new Exception("OutputFormat Konfiguration fehlerhaft!");
			}

			foreach (DataRow dr in ds.Tables["OutputFormat"].Rows)
			{
				if (dr.Table.Columns.Contains("type"))
				{
					if (dr["type"] != DBNull.Value)
					{
						if (((string)dr["type"]).Equals("DER", StringComparison.OrdinalIgnoreCase))
						{
							if (dr.Table.Columns.Contains("caption"))
							{
								if (dr["caption"] != DBNull.Value)
								{
									ToolTipProperties.SetText(RbDER, (string)dr["caption"]);
									bDERFound = true;
								}
							}
						}
						else if (((string)dr["type"]).Equals("PEM", StringComparison.OrdinalIgnoreCase))
						{
							if (dr.Table.Columns.Contains("caption"))
							{
								if (dr["caption"] != DBNull.Value)
								{
									ToolTipProperties.SetText(RbPEM, (string)dr["caption"]);
									bPEMFound = true;
								}
							}
						}
					}
				}
			}
			// With only one usable format there is nothing to choose, so the format choice is
			// hidden and that format is fixed below.
			if (!bDERFound || !bPEMFound)
			{
				IsVisibleOutputFormat = false;
			}
			if (!bDERFound && !bPEMFound)
			{
				throw new Exception("OutputFormat Konfiguration fehlerhaft!");
			}
			// PEM is preferred: with both formats configured PEM starts checked, and DER is
			// checked only when it is the sole format.
			if (bPEMFound)
			{
				//default is PEM
				RbPEM.IsChecked = true;
				RbDER.IsChecked = false;
			}
			else
			{
				if (bDERFound)
				{
					RbDER.IsChecked = true;
					RbPEM.IsChecked = false;
				}
			}

			if (ds.Tables.Contains("RequestAttribute"))
			{
				foreach (DataRow dr in ds.Tables["RequestAttribute"].Rows)
				{

					// A row without one of the oid, name or value columns is skipped silently. A
					// row with those columns but an empty cell throws.
					if (dr.Table.Columns.Contains("oid") && dr.Table.Columns.Contains("name") && dr.Table.Columns.Contains("value"))
					{
						if (dr["oid"] == DBNull.Value || dr["name"] == DBNull.Value || dr["value"] == DBNull.Value)
						{
							throw new Exception("RequestAttribute Konfiguration fehlerhaft!");
						}

						// Encodes the attribute as SEQUENCE { OID, SET { SEQUENCE { BMPString
						// name, BMPString value } } } ready to go into the request's attribute
						// list.
						asn1Sequence MyValueSequence = new asn1Sequence(
														new asn1BMPString((string)dr["name"]),
														new asn1BMPString((string)dr["value"])
													   );

						asn1Sequence MyAttributeSequence = new asn1Sequence(
														new asn1ObjectIdentifier((string)dr["oid"]),
														new asn1Set(MyValueSequence)
													   );

						ReqAttributes.Add(MyAttributeSequence);
					}
				}
			}
		}
		catch (Exception)
		{
			throw;
		}

	}

	/// <summary>
	/// The three control lists are recreated here, so only the controls made by this call are
	/// validated and encoded. Every attribute gets a control, but only displayed ones are added to
	/// a grid. Hidden ones still take part through their default value or selected state.
	/// </summary>
	private void PushAttributes()
	{

		NameAttributeEntries = new List<Entry>();
		KeyUsageAttributeCheckBoxes = new List<CheckBox>();
		ExtendedKeyUsageAttributeCheckBoxes = new List<CheckBox>();

		if (MyNameAttributes != null)
		{
			// nRow advances only for displayed rows, so hidden attributes leave no gaps in the
			// grid.
			int nRow = 0;
			// The base border style is looked up once and shared by every entry's Border.
			Application.Current.Resources.TryGetValue("EntryBorder", out object value);
			foreach (NameAttribute na in MyNameAttributes)
			{
				Label lb = new Label() { Text = na.Caption };
				lb.SetValue(Grid.RowProperty, nRow);
				lb.SetValue(Grid.ColumnProperty, 0);

				Entry en = new Entry();
				en.Text = na.DefaultValue;
				en.Focused += Entry_Focused;
				en.Unfocused += Entry_Unfocused;
				en.TextChanged += NameAttribute_Changed;
				NameAttributeBinding nab = new NameAttributeBinding() { Caption = na.Caption, Name = na.Name, Oid = na.Oid, DefaultValue = na.DefaultValue, Mandatory = na.Mandatory };
				en.BindingContext = nab;
				NameAttributeEntries.Add(en);

				Border myBorder = new Border();
				myBorder.SetValue(Grid.RowProperty, nRow);
				myBorder.SetValue(Grid.ColumnProperty, 1);

				myBorder.Style = value as Microsoft.Maui.Controls.Style;
				myBorder.Content = en;

				if (na.Displayed == true)
				{
					NameAttributesGrid.AddRowDefinition(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
					NameAttributesGrid.Add(lb);
					NameAttributesGrid.Add(myBorder);
					nRow++;
				}
			}
		}

		if (MyKeyUsageAttributes != null)
		{
			// ReadConfig leaves the arrays non-null, so reaching this point shows the key usage
			// section.
			IsVisibleKeyUsage = true;
			object[] MyKeyAttributes = MyKeyUsageAttributes.ToArray();

			// The usage grids start at row 1, leaving row 0 free.
			int nRow = 1;
			foreach (object item in MyKeyAttributes)
			{

				if (item is KeyUsageAttribute MyKeyItem)
				{
					// The initial checked state comes from the configured selected value. A hidden
					// box keeps that state, and because it stays in the list it is still encoded
					// when selected.
					CheckBox cb = new CheckBox() { IsChecked = MyKeyItem.Selected };
					cb.SetValue(Grid.RowProperty, nRow);
					cb.SetValue(Grid.ColumnProperty, 0);
					cb.BindingContext = MyKeyItem;
					KeyUsageAttributeCheckBoxes.Add(cb);

					Label lb = new Label() { Text = MyKeyItem.Caption, VerticalTextAlignment = TextAlignment.Center };
					lb.SetValue(Grid.RowProperty, nRow);
					lb.SetValue(Grid.ColumnProperty, 1);

					if (MyKeyItem.Displayed == true)
					{
						KeyUsageGrid.AddRowDefinition(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
						KeyUsageGrid.Add(cb);
						KeyUsageGrid.Add(lb);
						nRow++;
					}



				}
			}
		}

		if (MyExtendedKeyUsageAttributes != null)
		{
			IsVisibleExtendedKeyUsage = true;
			object[] MyExtendedKeyAttributes = MyExtendedKeyUsageAttributes.ToArray();
			int nRow = 1;
			foreach (object item in MyExtendedKeyAttributes)
			{

				if (item is ExtendedKeyUsageAttribute MyExtendedKeyItem)
				{
					CheckBox cb = new CheckBox() { IsChecked = MyExtendedKeyItem.Selected };
					cb.SetValue(Grid.RowProperty, nRow);
					cb.SetValue(Grid.ColumnProperty, 0);
					cb.BindingContext = MyExtendedKeyItem;
					ExtendedKeyUsageAttributeCheckBoxes.Add(cb);

					Label lb = new Label() { Text = MyExtendedKeyItem.Caption, VerticalTextAlignment = TextAlignment.Center };
					lb.SetValue(Grid.RowProperty, nRow);
					lb.SetValue(Grid.ColumnProperty, 1);

					if (MyExtendedKeyItem.Displayed == true)
					{
						ExtendedKeyUsageGrid.AddRowDefinition(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
						ExtendedKeyUsageGrid.Add(cb);
						ExtendedKeyUsageGrid.Add(lb);
						nRow++;
					}
				}
			}
		}

		//Public Key
		string sTemp;
		// If the card returns no public key data, a key pair is generated using the RSA size and
		// its result is shown instead.
		byte[] bTemp = KeyManager.GetPublicKeyData(MyCard, KeyInfo, false);
		if (bTemp == null)
		{
			//Assumption: Generate a new keypair
			sTemp = HelperClass.HexValuesToHexString(KeyManager.GenerateKeyPair(KeyInfo.KeysizeinBitsRSA));
		}
		else
		{
			sTemp = HelperClass.HexValuesToHexString(bTemp);
		}

		SetPublicKeyText(sTemp);

	}

	/// <summary>
	/// Strips spaces and line breaks, then writes the hex back two characters at a time, adding a
	/// space after each complete pair. For example "0A1B2" becomes "0A 1B 2": the odd last
	/// character gets no space. The result becomes CurrentPublicKey, which the TextChanged handler
	/// restores after any edit.
	/// </summary>
	private void SetPublicKeyText(string sTemp)
	{
		if (sTemp == null)
		{
			return;
		}

		sTemp = sTemp.Replace(" ", "").Replace("\n", "");
		if (sTemp.Length == 0)
		{
			return;
		}

		for (int i = 0; i < sTemp.Length; i = i + 2)
		{
			this.PublicKeyEditor.Text += sTemp[i];
			if (i + 1 < sTemp.Length)
			{
				this.PublicKeyEditor.Text += sTemp[i + 1];
				this.PublicKeyEditor.Text = this.PublicKeyEditor.Text + " ";
			}
		}

		CurrentPublicKey = this.PublicKeyEditor.Text;
	}
	/// <summary>
	/// Builds a PKCS#10 request: CertificationRequestInfo with version, subject, public key info
	/// and [0] attributes, then the signature algorithm and signature. It returns null when the
	/// curve OID is missing or the PIN login fails. Signing exceptions propagate to the caller.
	/// </summary>
	byte[] GenerateCSR(bool isECCKey)
	{
		//Version Object
		asn1Integer MyVersion = new asn1Integer(new byte[] { 0 }); //Version 1

		List<asn1> NameAttributes = new List<libASN1.asn1>();

		StringBuilder SubjectNameString = new StringBuilder();
		bool bFirst = false;
		foreach (Entry entry in NameAttributeEntries)
		{
			// Each name attribute becomes its own SET holding one OID/value pair, in the order of
			// the entries.
			NameAttributes.Add(ConvertNameAttributeToAsn1(entry.Text, ((NameAttributeBinding)entry.BindingContext).Oid));

			SubjectNameString.Append(ConvertNameAttributeToString(entry.Text, ((NameAttributeBinding)entry.BindingContext).Caption));

			if (bFirst == false)
			{
				bFirst = true;
			}
			else
			{
				SubjectNameString.Append(";");
			}
		}

		//Subject Object
		asn1Sequence MySubject = new asn1Sequence(NameAttributes.ToArray());
		#region ...Public Key Part...

		asn1Sequence MyPubKeyInfoSeq = null;

		//Subject Public Key
		if (isECCKey == true)
		{
			byte[] bCurveOID = KeyManager.GetCurveOID(MyCard, KeyInfo);

			if (bCurveOID == null)
			{
				return null;
			}

			// The public key bytes are wrapped in a BIT STRING together with the id-ecPublicKey
			// algorithm and its curve OID, or with rsaEncryption below.
			MyPubKeyInfoSeq = new asn1Sequence(
									asn1.oidECPublicKey(new asn1ObjectIdentifier(bCurveOID)),
									new asn1BitString(KeyManager.GetPublicKeyData(MyCard, KeyInfo, false))
								   );
		}
		else
		{

			MyPubKeyInfoSeq = new asn1Sequence(
										  asn1.oidRSAEncryption(),
										  new asn1BitString(KeyManager.GetPublicKeyData(MyCard, KeyInfo, false))
								   );
		}
		#endregion
		#region ...Request Attribute Part...
		//Attributes
		List<asn1> Requests = new List<asn1>();
		if (KeyUsageAttributeCheckBoxes != null)
		{
			//Key Usage
			asn1 KeyUsageRet = ConvertSelectedKeyUsageAttributesToAsn1();
			if (KeyUsageRet != null)
			{
				Requests.Add(KeyUsageRet);
			}
		}

		//ExtendedKey Usage
		if (ExtendedKeyUsageAttributeCheckBoxes != null)
		{
			asn1 ExtendedKeyUsageRet = ConvertSelectedExtendedKeyUsageAttributesToAsn1();
			if (ExtendedKeyUsageRet != null)
			{
				Requests.Add(ExtendedKeyUsageRet);
			}
		}


		// The key usage and extended key usage extensions are packed into one extension request
		// attribute and joined to the configured attributes.
		ReqAttributes.Add(asn1.createRequestExtension(Requests.ToArray()));
		#endregion

		asn1Sequence CSRInfoObject = new asn1Sequence(
																	MyVersion,
																	MySubject,
																	MyPubKeyInfoSeq,
																	new asn1Choice(0, ReqAttributes.ToArray()) //OPT
																);

		int iKeysize;
		if (isECCKey == true)
		{
			iKeysize = KeyInfo.KeysizeinBitsECC;
		}
		else
		{
			// For RSA the size is given in bytes, e.g. 2048 bits gives 256, which is the length of
			// the padded block SignRequest builds.
			iKeysize = KeyInfo.KeysizeinBitsRSA / 8;
		}

		// Only for this PIN reference and these two card types is a login run first. The login
		// runs on a pool thread and this handler blocks until it finishes; a failed login yields
		// no request.
		if (KeyInfo.PintoUse == "81")
		{
			if (MyCard.IsSignatureCard2 || MyCard.IsSignatureCard3)
			{
				Task<bool> signatureLoginTask = Task.Run(() => Personal.DoLogin(KeyInfo.PintoUse, MyParent.GlobalIni, MyParent));
				signatureLoginTask.Wait();

				if (!signatureLoginTask.Result)
				{
					return null;

				}
			}
		}


		// The signed bytes are the DER encoding of the request info, the same bytes that go into
		// the outer sequence.
		byte[] bSigData = isECCKey == true ? SignRequestECC(CSRInfoObject.asArray) : SignRequest(CSRInfoObject.asArray, iKeysize, true);

		asn1Sequence CSR = new asn1Sequence(
															CSRInfoObject,
															isECCKey == true ? asn1.oidEcdsaWithSHA256() : asn1.oidSha256WithRSAEncryption(),
															new asn1BitString(bSigData)
													);


		return CSR.asArray;

	}

	/// <summary>
	/// Builds a self-signed X.509 v3 certificate. The subject is used as the issuer too, validity
	/// runs from now to one year ahead in UTC, and the serial number is a random 10-byte integer.
	/// The extensions are the configured request attributes plus the selected usages, placed in the
	/// [3] field. Like GenerateCSR, it returns null when the EC curve OID is missing.
	/// </summary>
	byte[] GenerateCertificate(bool isECCKey)
	{

		List<asn1> NameAttributes = new List<libASN1.asn1>();
		foreach (Entry entry in NameAttributeEntries)
		{
			NameAttributes.Add(ConvertNameAttributeToAsn1(entry.Text, ((NameAttributeBinding)entry.BindingContext).Oid));
		}

		//Subject Object
		asn1Sequence MySubject = new asn1Sequence(NameAttributes.ToArray());

		#region ...Public Key Part...

		asn1Sequence MyPubKeyInfoSeq = null;

		//Subject Public Key
		if (isECCKey == true)
		{
			byte[] bCurveOID = KeyManager.GetCurveOID(MyCard, KeyInfo);
			if (bCurveOID == null)
			{
				return null;
			}
			MyPubKeyInfoSeq = new asn1Sequence(
									asn1.oidECPublicKey(new asn1ObjectIdentifier(bCurveOID)),
									new asn1BitString(KeyManager.GetPublicKeyData(MyCard, KeyInfo, false))
								   );
		}
		else
		{

			MyPubKeyInfoSeq = new asn1Sequence(
										  asn1.oidRSAEncryption(),
										  new asn1BitString(KeyManager.GetPublicKeyData(MyCard, KeyInfo, false))
								   );
		}
		#endregion

		//Validity
		asn1Sequence MyValidity = new asn1Sequence(
										new asn1UTCTime(DateTime.UtcNow),
										new asn1UTCTime(DateTime.UtcNow.AddYears(1))
							 );

		#region ...Request Attribute Part...
		//Attributes
		List<asn1> Requests = new List<asn1>();
		if (KeyUsageAttributeCheckBoxes != null)
		{
			//Key Usage
			asn1 KeyUsageRet = ConvertSelectedKeyUsageAttributesToAsn1();
			if (KeyUsageRet != null)
			{
				Requests.Add(KeyUsageRet);
			}
		}

		//ExtendedKey Usage
		if (ExtendedKeyUsageAttributeCheckBoxes != null)
		{
			asn1 ExtendedKeyUsageRet = ConvertSelectedExtendedKeyUsageAttributesToAsn1();
			if (ExtendedKeyUsageRet != null)
			{
				Requests.Add(ExtendedKeyUsageRet);
			}
		}

		// Unlike the CSR path, the usage extensions are added directly to the [3] extension
		// sequence rather than wrapped in an extension request.
		ReqAttributes.AddRange(Requests.ToArray());
		#endregion

		// The algorithm identifier here must match the one in the outer certificate sequence; both
		// are chosen from the same flag.
		asn1Sequence MyCertifcateInfo = new asn1Sequence(
										new asn1Choice(0, asn1Integer.v3()),
										asn1Integer.Random(10),
										isECCKey == true ? asn1.oidEcdsaWithSHA256() : asn1.oidSha256WithRSAEncryption(),
										MySubject,
										MyValidity,
										MySubject,
										MyPubKeyInfoSeq,
										new asn1Choice(3, new asn1Sequence(ReqAttributes.ToArray()))
							 );

		// For RSA the padded block length comes from the length of the public key data read with
		// the third argument set to true, as mapped by GetPublicKeySizeFromPublicKey.
		asn1Sequence MyCertificate = new asn1Sequence(
														MyCertifcateInfo,
														isECCKey == true ? asn1.oidEcdsaWithSHA256() : asn1.oidSha256WithRSAEncryption(),
														new asn1BitString(isECCKey == true ? SignRequestECC(MyCertifcateInfo.asArray) : SignRequest(MyCertifcateInfo.asArray, GetPublicKeySizeFromPublicKey(KeyManager.GetPublicKeyData(MyCard, KeyInfo, true)), true))
									  );

		return MyCertificate.asArray;

	}


	/// <summary>
	/// Encodes one relative distinguished name as SET { SEQUENCE { OID, IA5String } }. It returns
	/// null for null or empty text.
	/// </summary>
	public asn1 ConvertNameAttributeToAsn1(string text, string oid)
	{
		if (text != null && text.Length > 0)
		{
			return new asn1Set(
					new asn1Sequence(
						new asn1ObjectIdentifier(oid),
						new asn1IA5String(text)
					  )
				  );
		}
		//Value empty
		return null;
	}

	/// <summary>
	/// Gives "caption=text", or an empty string when the text is empty.
	/// </summary>
	public string ConvertNameAttributeToString(string text, string caption)
	{
		if (text != null && text.Length > 0)
		{
			return caption + "=" + text;
		}
		//Value empty
		return "";
	}

	/// <summary>
	/// Collects the bit numbers of the checked boxes into a bool array sized to the highest checked
	/// bit plus one. For example, bits 0 and 2 checked give [true, false, true]. It returns null
	/// when nothing is checked, and the caller then leaves the extension out.
	/// </summary>
	public asn1 ConvertSelectedKeyUsageAttributesToAsn1()
	{
		if (KeyUsageAttributeCheckBoxes != null)
		{
			if (KeyUsageAttributeCheckBoxes.Count > 0)
			{
				List<KeyUsageAttribute> MyKeyUsageAttributesChecked = new List<KeyUsageAttribute>();
				foreach (CheckBox cb in KeyUsageAttributeCheckBoxes)
				{
					if (cb.IsChecked == true)
					{
						KeyUsageAttribute ka1 = (KeyUsageAttribute)cb.BindingContext;
						MyKeyUsageAttributesChecked.Add(ka1);
					}
				}
				if (MyKeyUsageAttributesChecked.Count > 0)
				{
					int HighestBitValue = 0;
					foreach (KeyUsageAttribute ka in MyKeyUsageAttributesChecked)
					{
						if (HighestBitValue < ka.Bit)
						{
							HighestBitValue = ka.Bit;
						}
					}

					bool[] KeyUsages = new bool[HighestBitValue + 1];

					for (int n = 0; n < KeyUsages.Length; n++)
					{
						KeyUsages[n] = false;
					}

					foreach (KeyUsageAttribute ka in MyKeyUsageAttributesChecked)
					{
						KeyUsages[ka.Bit] = true;
					}

					return asn1.createKeyUsageSequence(KeyUsages);
				}
			}
		}
		return null;
	}

	/// <summary>
	/// Each checked attribute supplies its own encoded OID. With none checked it returns null and
	/// no extended key usage extension is added.
	/// </summary>
	public asn1 ConvertSelectedExtendedKeyUsageAttributesToAsn1()
	{
		if (ExtendedKeyUsageAttributeCheckBoxes != null)
		{
			if (ExtendedKeyUsageAttributeCheckBoxes.Count > 0)
			{
				List<ExtendedKeyUsageAttribute> MyExtendedKeyUsageAttributesChecked = new List<ExtendedKeyUsageAttribute>();
				foreach (CheckBox cb in ExtendedKeyUsageAttributeCheckBoxes)
				{
					if (cb.IsChecked == true)
					{
						ExtendedKeyUsageAttribute eka1 = (ExtendedKeyUsageAttribute)cb.BindingContext;
						MyExtendedKeyUsageAttributesChecked.Add(eka1);
					}
				}
				List<asn1> OIDs = new List<asn1>();

				if (MyExtendedKeyUsageAttributesChecked.Count > 0)
				{
					foreach (ExtendedKeyUsageAttribute eka in MyExtendedKeyUsageAttributesChecked)
					{
						OIDs.Add(eka.asASN1);
					}
				}
				if (OIDs.Count > 0)
				{
					return asn1.createExtendedKeyUsageSequence(OIDs.ToArray());
				}
			}
		}
		return null;
	}

	/// <summary>
	/// Hashes the data with SHA-256 and wraps the hash in a DigestInfo. With padding it builds the
	/// PKCS#1 v1.5 block 00 01 FF..FF 00 DigestInfo sized to iKeySize. For example, a 256-byte size
	/// and a 51-byte DigestInfo give 202 FF bytes. The card signs the block inside a transaction,
	/// and EndTransaction runs even when a step throws.
	/// </summary>
	private byte[] SignRequest(byte[] bData, int iKeySize, bool padding)
	{
		List<byte> MyRet = new List<byte>();
		byte[] bHash;
		using (SHA256 SHA256 = SHA256.Create())
		{
			bHash = SHA256.ComputeHash(bData);
		}

		asn1Sequence MyInfo = new asn1Sequence(
								asn1.oidSha256(),
								new asn1Octetstring(bHash)
							  );

		bHash = (byte[])MyInfo.asArray.Clone();

		//Padding
		if (padding == true)
		{
			// With Decrypt set, one more leading zero is added, so the block is one byte longer
			// than iKeySize.
			if (KeyInfo.Decrypt)
			{
				MyRet.Add(0x00);
			}
			MyRet.Add(0x00);
			MyRet.Add(0x01);
			for (int n = 0; n < iKeySize - 3 - bHash.Length; n++)
			{

				MyRet.Add(0xFF);
			}

			MyRet.Add(0x00);
			MyRet.AddRange(bHash);
			bHash = MyRet.ToArray();
		}



		try
		{
			MyCard.BeginTransaction();

			CardResponse MyRes = MyCard.SelectApplicationbyAppID(KeyInfo.Aid);
			if (!MyRes.Success)
			{
				throw new Exception("Fehler beim Selektieren des Requests! " + MyRes.SW);
			}

			byte bAlgo;
			if (KeyInfo.Decrypt)
			{
				bAlgo = 0xB8;
			}
			else
			{
				bAlgo = 0xB6;
			}

			// Selects the key on the card before signing. The last argument is true only when the
			// card's major version is not 4 and the key asks for an algorithm id to be set.
			MyRes = MyCard.MSESet(0x0A, KeyInfo.IdByte, 0x84, 0x41, bAlgo, MyCard.getMajorVersion() != 4 && KeyInfo.SetMSEAlgoID);

			if (!MyRes.Success)
			{
				throw new Exception("Fehler beim Setzen des Keys ! " + MyRes.SW.ToString("X2"));
			}

			MyRes = MyCard.SignData(bHash, KeyInfo.Decrypt);

			if (!MyRes.Success)
			{
				throw new Exception("Fehler beim Signieren des Requests! " + MyRes.SW.ToString("X2"));
			}
			else
			{
				// A copy of the card response is returned, so the caller does not share the
				// response object's array.
				return (byte[])MyRes.Response.Clone();
			}
		}
		catch (Exception)
		{
			throw;
		}
		finally
		{
			MyCard.EndTransaction();
		}
	}

	/// <summary>
	/// Sends the raw SHA-256 hash, without padding, to the card. It expects a 64-byte answer, whose
	/// first 32 bytes are r and last 32 bytes are s, and re-encodes them as the DER SEQUENCE {
	/// INTEGER r, INTEGER s } used in ECDSA signatures. Any other response length throws.
	/// </summary>
	private byte[] SignRequestECC(byte[] bData)
	{
		byte[] bHash;
		using (SHA256 SHA256 = SHA256.Create())
		{
			bHash = SHA256.ComputeHash(bData);
		}

		try
		{
			MyCard.BeginTransaction();

			CardResponse MyRes = MyCard.SelectApplicationbyAppID(KeyInfo.Aid);
			if (!MyRes.Success)
			{
				throw new Exception("Fehler beim Selektieren des Requests!");
			}

			byte bAlgo;
			if (KeyInfo.Decrypt)
			{
				bAlgo = 0xB8;
			}
			else
			{
				bAlgo = 0xB6;
			}

			MyRes = MyCard.MSESet(0x0A, KeyInfo.IdByte, 0x84, 0x41, bAlgo, MyCard.getMajorVersion() != 4 && KeyInfo.SetMSEAlgoID);

			if (!MyRes.Success)
			{
				throw new Exception("Fehler beim Setzen des Keys!");
			}


			MyRes = MyCard.SignData(bHash, KeyInfo.Decrypt);

			if (!MyRes.Success)
			{
				throw new Exception("Fehler beim Signieren des Requests!");
			}
			else
			{
				if (MyRes.Response.Length != 64)
				{
					throw new Exception("Fehler beim Signieren des Requests!");
				}

				List<byte> r = new List<byte>();
				List<byte> s = new List<byte>();

				//the "fix" for pkcs15 cards
				if ((MyRes.Response[0] & 0x80) != 0)
				{
					// A DER INTEGER whose first byte has the high bit set would be read as
					// negative, so a zero byte is added in front. For example, r starting with
					// 0x9C becomes 33 bytes.
					r.Add(0x00);

				}
				r.AddRange((MyRes.Response.Take(32)).ToArray<byte>());


				//the "fix" for pkcs15 cards
				if ((MyRes.Response[32] & 0x80) != 0)
				{
					s.Add(0x00);

				}
				s.AddRange((MyRes.Response.Skip(32)).ToArray<byte>());


				asn1Sequence MySigRet = new asn1Sequence(
					new asn1Integer(r.ToArray()),
					new asn1Integer(s.ToArray())
				   );

				return MySigRet.asArray;
			}
		}
		catch (Exception)
		{
			throw;
		}
		finally
		{
			MyCard.EndTransaction();
		}
	}

	/// <summary>
	/// Maps the public key data length to the padded block length: 270 or 271 bytes give 256, 398
	/// or 399 give 384, and any other length falls back to 256.
	/// </summary>
	private int GetPublicKeySizeFromPublicKey(byte[] bPubKey)
	{
		if (bPubKey.Length == 270 || bPubKey.Length == 271)
		{
			return 256;
		}

		if (bPubKey.Length == 398 || bPubKey.Length == 399)
		{
			return 384;
		}
		return 256;
	}

	/// <summary>
	/// Base64-encodes the DER bytes between CERTIFICATE REQUEST header and footer lines, in lines
	/// of at most 64 characters, each ending with "\n". For example, 100 bytes give 136 Base64
	/// characters, split into lines of 64, 64 and 8. The text is returned as ASCII bytes.
	/// </summary>
	private byte[] GeneratePEM(byte[] bData)
	{
		List<string> LizenzDatei = new List<string>();

		string sBase64 = Convert.ToBase64String(bData);

		LizenzDatei.Add("-----BEGIN CERTIFICATE REQUEST-----");
		while (sBase64.Length > 0)
		{
			if (sBase64.Length > 64)
			{
				LizenzDatei.Add(sBase64.Substring(0, 64));
				sBase64 = sBase64.Remove(0, 64);
			}
			else
			{
				LizenzDatei.Add(sBase64);
				break;
			}
		}

		LizenzDatei.Add("-----END CERTIFICATE REQUEST-----");

		string sDataOut = "";

		string[] saTemp = LizenzDatei.ToArray();

		foreach (string s in saTemp)
		{
			sDataOut = sDataOut + s + "\n";
		}

		return Encoding.ASCII.GetBytes(sDataOut);
	}
	#endregion



}
