/*
 * Holds a product's name and major/minor version, the TCOS and library versions, user setting
 * flags and a list of applications that can be searched by AID or by name. Static members classify
 * the running OS from Environment.OSVersion.Platform to pick a path separator. CopySettings
 * carries two user flags over from another instance.
 */
using libSmartCard;

namespace CardManager.Classes;

/// <summary>
/// Helperclass for version information
/// </summary>
public class VersionInformation
{
	private string versionName;
	
	private int majorVersion, minorVersion, tcosmajorVersion, tcosminorVersion, libmajorVersion, libminorVersion;

	public List<Applications> Applications;

	public VersionType Versiontype { get; set; }

	public string VersionName
	{
		get
		{
			return versionName;
		}
	}

    public string VersionString { get; set; }

	public int MajorVersion
	{
		get
		{
			return majorVersion;
		}
	}

	public int MinorVersion
	{
		get
		{
			return minorVersion;
		}
	}

	public int TcosMajorVersion
	{
		get
		{
			return tcosmajorVersion;
		}
		set
		{
			tcosmajorVersion = value;
		}
	}

	public int TcosMinorVersion
	{
		get
		{
			return tcosminorVersion;
		}
		set
		{
			tcosminorVersion = value;
		}
	}

	public int LibMajorVersion
	{
		get
		{
			return libmajorVersion;
		}
		set
		{
			libmajorVersion = value;
		}
	}

	public int LibMinorVersion
	{
		get
		{
			return libminorVersion;
		}
		set
		{
			libminorVersion = value;
		}
	}

	public bool IsECC
	{
		get
		{
			// True only for TCOS 3.4; for example, 3.5 or 4.4 gives false.
			return tcosmajorVersion == 3 && tcosminorVersion == 4;
		}
	}

	public string PathToConfig { get; set; }

	public string PathToDocumentation { set; get; }

	public static int PlatformID
	{
		get
		{
			return (int)Environment.OSVersion.Platform;
		}
	}
	
	public static string Separator
	{
		get
		{
			// Unix gets two forward slashes and every other platform gets one backslash.
			if (Unix)
				return "//";
			return "\\";
		}
	}
	
	public static string Platform
	{
		get
		{
			// Casting back to the enum gives its name, for example 4 becomes "Unix"; a value the
			// enum does not define, such as 128, prints as its digits.
			return ((System.PlatformID)PlatformID).ToString();
		}
	}

	public static bool Unix
	{
		get
		{
			// Platform values 4 and 6 are the enum's Unix and MacOSX, and 128 is also treated as
			// Unix; any other value, including Win32NT, falls through to false.
			switch (PlatformID)
			{
				case 128:
				case 4:
				case 6:
					return true;
			}
			return false;
		}
	}

	public static bool Win32
	{
		get
		{
			return !Unix;
		}
	}

	public bool UseAccessControl { get; set; }

	public bool UsePinPad { get; set; }
	
	public bool OnlineCertCheck { get; set; }
	
	public bool ExtendedView { get; set; }
	
	public bool IsElevated
	{
		get; set;
    }

	public bool UseElevated
	{
		get; set;
    }

	public bool ExtendedLength { get; set; }

	public bool OnlyMSCPCerts { get; set; }

	public VersionInformation(string name, int major, int minor)
	{
		versionName = name;
		majorVersion = major;
		minorVersion = minor;
		// The list starts empty, so both Contains methods return false until entries are added.
		Applications = new List<Applications>();
	}

	public bool ContainsAID(string aID)
	{
		foreach (Applications application in Applications)
		{
			// The == comparison is ordinal and case-sensitive, and the first match ends the
			// search.
			if (application.AID == aID)
			{
				return true;
			}
		}
		return false;
	}

	public bool ContainsApplicationName(string name)
	{
		foreach (Applications application in Applications)
		{
			if (application.Name == name)
			{
				return true;
			}
		}
		return false;
	}

    public void CopySettings(VersionInformation oldSettings)
    {
        // Only these two flags are copied; all other settings keep this instance's values.
        UsePinPad = oldSettings.UsePinPad;
        OnlineCertCheck = oldSettings.OnlineCertCheck;
    }
}
