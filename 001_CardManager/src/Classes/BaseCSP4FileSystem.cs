using libPCSC;
using libSmartCard;
using libSmartCard.Utility;
using Microsoft.Win32;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;

namespace CardManager.Classes
{
    /// <summary>
    /// Implements BaseCSP4 file system methods
    /// </summary>
    public class BaseCSP4FileSystem
    {
        /// <summary>
        /// The card whose virtual file system is listed and changed here.
        /// </summary>
        public SmartCard MyCard { get; set; }
        public VersionInformation MyVersion { get; set; }

        /// <summary>
        /// This list is replaced, not updated in place, on each refresh. Code holding the old
        /// reference keeps stale entries.
        /// </summary>
        public List<FileEntry> MyFileEntries { get; set; }

        public BaseCSP4FileSystem(SmartCard myCard, VersionInformation myVersion)
        {
            this.MyCard = myCard;
            this.MyVersion = myVersion;
            MyFileEntries = tcosVFS.ListAllFileEntries(this.MyCard);
        }

        /// <summary>
        /// Read the actual file list from card into the list of file entries
        /// </summary>
        private void Refresh()
        {
            MyFileEntries = tcosVFS.ListAllFileEntries(this.MyCard);
        }

        /// <summary>
        /// Delete a card file depending on the given file entry
        /// </summary>
        /// <param name="f">File entry information</param>
        public void Delete(FileEntry f)
        {
            // The entry is deleted by directory name and file name, then the list is reread, so it
            // reflects what the card actually holds.
            tcosVFS.deleteFile(this.MyCard, f.Dirname, f.Filename);
            Refresh();
        }
    }
}
