using System.Net.WebSockets;
using System.Xml.Serialization;

namespace CardManager.Classes
{
    /// <summary>
    /// Types of version.
    /// </summary>
    public enum VersionType
    {
        /// <summary>
        /// Standard version.
        /// </summary>
        Standard = 10,   
        /// <summary>
        /// Professional version.
        /// </summary>
        Professional = 20,
        /// <summary>
        /// Developer version.
        /// </summary>
        Developer = 30
    }

    /// <summary>
    /// The different return values of login methods.
    /// </summary>
    public enum LoginReturn
    {
        /// <summary>
        /// Values follow declaration order, so inserting or reordering members changes the stored
        /// numbers.
        /// </summary>
        LoggedIn,
        WrongTry,
        Locked,
        Cancelled,
        CardRemoved,
        ConnError,
        PinVerifyError,
        /// <summary>
        /// These three members carry the remaining try count in their names, so callers can report
        /// it without a separate value.
        /// </summary>
        WrongTry_2_left,
        WrongTry_1_left,
        WrongTry_0_left
    }

    /// <summary>
    /// Undeclared values start at zero in this order.
    /// </summary>
    public enum NotificationType
    { 
        Info,
        Success,
        Warning,
        Fail
    }
}
