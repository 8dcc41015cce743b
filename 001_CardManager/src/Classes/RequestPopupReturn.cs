/*
 * Two logic-free property bags: one carries an X509Certificate2, the Csr bytes and an IsPem flag;
 * the other carries a Success flag and a Message.
 */
namespace CardManager.Classes
{
    public class RequestPopupReturn
    {
        public System.Security.Cryptography.X509Certificates.X509Certificate2 Cert
        {
            set;
            get;
        }
        public byte[] Csr
        {
            set;
            get;
        }
        public bool IsPem
        {
            set;
            get;
        }
    }
    public class ResetMscpPopupReturn
    {
        public  bool Success { get; set; }
        public  string Message { get; set; }
    }
}
