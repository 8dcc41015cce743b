/*
 * Lists the files and directories of a smart card's master file, or of one directory directly
 * below it, turning each entry into a FileBrowserItem. ListMF and ListSubDir set the path text,
 * open a card transaction and select the target, then call ListDirectory. ListDirectory reads the
 * file and directory lists, selects each entry to read its FCP, and chooses its text, icon and
 * tooltip. The card in GlobalIni.MyCard is shared state: every select moves its current position,
 * so each listing starts again from the MF. Items come out in the order up entry, directories,
 * files.
 */
using CardManager.ViewModels;
using CardManager.Classes;
using libSmartCard;
using libPCSC;
using libSmartCard.Types;
using libSmartCard.UI;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System;
using System.Collections.Generic;

namespace CardManager.ViewModels
{
    public class FileBrowserViewModel : INotifyPropertyChanged
    {
        #region properties

        /// <summary>
        /// Must be set before any listing. ListMF and ListSubDir dereference GlobalIni.MyCard
        /// directly; only ListDirectory checks the card for null.
        /// </summary>
        public Global GlobalIni;

        /// <summary>
        /// Used only as the middle segment of CurrentDirText. If it is still null, string
        /// concatenation treats it as empty.
        /// </summary>
        private string mFNodeName;
        private string currentDir;
        private string currentDirText;
        private List<FileBrowserItem> myNodes;
        private libSmartCard.browserCache myCache;

        public string MFNodeName
        {
            get=> mFNodeName;
            set => SetProperty(ref mFNodeName, value);
        }

        public string CurrentDir
        {
            get => currentDir;
            set => SetProperty(ref currentDir, value);
        }

        public string CurrentDirText
        {
            get => currentDirText;
            set => SetProperty(ref currentDirText, value);
        }

        public List<FileBrowserItem> MyNodes
        {
            get => myNodes;
            set => SetProperty(ref myNodes, value);
        }

        public browserCache MyCache
        {
            get => myCache;
            set => SetProperty(ref myCache, value);
        }

        #endregion

        #region public functions

        /// <summary>
        /// For example, reader A, MFNodeName MF and sPath 4100 give the text A\MF\4100. An empty
        /// path leaves a trailing backslash: A\MF\.
        /// </summary>
        private void PathChange(string sPath)
        {
            CurrentDir = sPath;
            CurrentDirText = GlobalIni.MyCard.Reader + "\\" + MFNodeName + "\\" + sPath;
        }

        /// <summary>
        /// The path text changes before the card is touched, so it already shows the root even if
        /// SelectMF then throws. The finally block ends the transaction on success and on failure.
        /// </summary>
        public void ListMF()
        {
            PathChange("");
            GlobalIni.MyCard.BeginTransaction();
            try
            {
                GlobalIni.MyCard.SelectMF();
                ListDirectory(false);
            }
            finally
            {
                GlobalIni.MyCard.EndTransaction();
            }
        }

        /// <summary>
        /// Selecting the MF first makes the lookup start at the root, whatever the card had
        /// selected before, so fileID is taken as a child of the MF.
        /// </summary>
        public void ListSubDir(string fileID)
        {
            PathChange(fileID);
            GlobalIni.MyCard.BeginTransaction();
            try
            {
                GlobalIni.MyCard.SelectMF();
                GlobalIni.MyCard.SelectApplicationbyFileID(fileID);
                // Passing true adds the up entry and skips the directory branch of ListDirectory.
                ListDirectory(true);
            }
            finally
            {
                GlobalIni.MyCard.EndTransaction();
            }
        }

        /// <summary>
        /// isSubDir decides two things: whether an up entry is added first, and whether directories
        /// are listed at all. The directory branch runs only when isSubDir is false. The
        /// transaction begun here sits inside the one the caller opened and is closed by its own
        /// finally.
        /// </summary>
        private void ListDirectory(bool isSubDir)
        {
            SmartCard mySmartCard;
            mySmartCard = GlobalIni.MyCard;
            // Returns before MyNodes is touched, so a missing card leaves the previous list in
            // place.
            if (mySmartCard == null) return;
            // The change notice fires here, while the list is still empty, and again once it is filled.
            MyNodes = new List<FileBrowserItem>();
            List<FileBrowserItem> nodes = new List<FileBrowserItem>();
            List<FileBrowserItem> nodesDir = new List<FileBrowserItem>();
            mySmartCard.BeginTransaction();
            try
            {
                // Both calls list the currently selected directory. Either may return null, and
                // null is treated as no entries.
                string[] files = mySmartCard.ListFiles();
                string[] dirs = mySmartCard.ListDirectories();

                // Files are sorted in invariant-culture order, which does not depend on the
                // machine's culture settings. Directories keep the order the card returns them in.
                if (files != null) Array.Sort(files, StringComparer.InvariantCulture);

                if (isSubDir)
                {
                    // This item goes straight into MyNodes, so it comes before both the
                    // directories and the files added later.
                    FileBrowserItem item = new FileBrowserItem();
                    item.Text = "...";
                    item.Tag = "UpFolder";
                    item.Icon = "UpFolder";
                    MyNodes.Add(item);
                }


                if (files != null)
                {
                    foreach (string s in files)
                    {
                        byte[] result;
                        // Each file in turn becomes the card's current file while its response is
                        // parsed into an FCP.
                        result = mySmartCard.SelectFilebyID(s, eFileInfo.Response).Response;
                        FCP fcp = mySmartCard.getFCPFromData(result);
                        FileBrowserItem item = new FileBrowserItem();
                        item.Text = s;
                        item.Tag = "File";
                        // When the FCP reports a recognised FileType, the type description
                        // replaces the file ID as the text and the icon is File_System. The
                        // tooltip set below still shows the raw ID.
                        if (fcp.FileType != InternalFileType.Notset)
                        {
                            string displayType = FCP.getFileTypeDescription(fcp.FileType);
                            item.Icon = "File_System";
                            item.Text = displayType;
                        }
                        else
                        {
                            // Files with no recognised type get a record icon or a plain file
                            // icon, depending on isRecord.
                            if (fcp.isRecord == true)
                            {
                                item.Icon = "File_Record";
                            }
                            else
                            {
                                item.Icon = "File";
                            }
                        }
                        item.Tooltip = s;
                        nodes.Add(item);
                    }
                }

                if (dirs != null)
                {
                    foreach (string s in dirs)
                    {
                        FileBrowserItem item = new FileBrowserItem();
                        item.Text = s;
                        // In a subdirectory this branch is skipped, so no directory items are
                        // produced there.
                        if (isSubDir == false)
                        {
                            // The application list is read again for every directory, although the
                            // result does not depend on s.
                            libSmartCard.Applications[] Applications = mySmartCard.ListApplications();
                            // Re-selecting the MF is needed before each directory, because the
                            // previous SelectApplicationbyFileID left the card inside a sibling
                            // directory.
                            mySmartCard.SelectMF();
                            byte[] result_dir = mySmartCard.SelectApplicationbyFileID(s, eFileInfo.Response).Response;
                            FCP fcp_application = mySmartCard.getFCPFromData(result_dir);
                            // An empty AID string means the directory carries no application
                            // identifier, so its text stays the file ID.
                            if (fcp_application.AIDAsString != "")
                            {
                                string displayName = "";
                                if (Applications != null)
                                {
                                    // There is no break, so if two entries share the AID, the last
                                    // one's name wins.
                                    foreach (libSmartCard.Applications app in Applications)
                                    {
                                        if (app.AID == fcp_application.AIDAsString) displayName = app.Name;
                                    }
                                }
                                // Names are looked up in this order: the card's application list,
                                // then the AppIDs table, then the AID string itself. For example,
                                // an AID found in neither place shows its own AID text, with the
                                // tooltip "AID - ID".
                                if (displayName == "") displayName = AppIDs.getAppNamebyAID(fcp_application.AIDAsString);
                                if (displayName != "")
                                {
                                    item.Text = displayName;
                                }
                                else
                                {
                                    item.Text = fcp_application.AIDAsString;
                                }
                                item.Tooltip = fcp_application.AIDAsString + " - " + s;
                            }
                            else
                            {
                                item.Tooltip = s;
                            }

                            // Name keeps the file ID while Text may show a display name; the file
                            // ID is what ListSubDir takes as fileID.
                            item.Name = s;
                            item.Tag = "Folder";
                            item.Icon = "Folder";
                            nodesDir.Add(item);
                        }
                    }
                }

                // Directories are appended before files, after any up entry already in the list.
                MyNodes.AddRange(nodesDir);
                MyNodes.AddRange(nodes);
                // The list is filled after it was set, so its change is told again.
                OnPropertyChanged(nameof(MyNodes));
            }
            finally
            {
                mySmartCard.EndTransaction();
            }
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Calls for MyNodes pass through here only when a new list is assigned. Filling that list
        /// in place relies on the direct OnPropertyChanged call instead.
        /// </summary>
        private bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (Equals(storage, value))
                return false;

            storage = value;
            OnPropertyChanged(propertyName);
            return true;
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }

}
