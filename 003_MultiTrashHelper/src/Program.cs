/*
 * Starts the program from a command line that names a text file of paths, one per line, plus
 * optional switches. Main parses the switches into static flags, reads the list and passes each
 * path to addFiles, which fills the shared FileList and DirectoryList. From those counts it builds
 * a phrase such as "these 2 folders and 5 files" in fileCountStr. It then deletes the list file
 * and opens frmMain only when that phrase is non-empty.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
 
namespace MultiTrashHelper
{
    static class Program
    {
        /// <summary>
        /// Empty until Main builds the count phrase, and stays empty when no listed path exists.
        /// </summary>
        public static string fileCountStr = "";
        public static string strShred = "";
        /// <summary>
        /// Hold path strings added by addFiles, with no duplicate check, so a path listed twice is
        /// added twice.
        /// </summary>
        public static System.Collections.ArrayList FileList = new System.Collections.ArrayList();
        public static System.Collections.ArrayList DirectoryList = new System.Collections.ArrayList();
       
        private static bool bIsConfirm = false;
        private static bool bIsProgress = false;
        private static bool bIsShredder = true;
        private static bool paranoid = false;
 
        /// <summary>
        /// Default list location beside the executable, used when no path argument is given.
        /// </summary>
        private static string fList = Application.StartupPath + "\\FileList.dat";
        /// <summary>
        /// Replaced by whatever text follows "/m:" on the command line.
        /// </summary>
        public static string ShredMethod = "01r0";
 
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
 
            // Any exception while parsing is swallowed, keeping the values set before it.
            try
            {
                if (args.Length > 0)
                {
                    // Later arguments win, so if several plain paths are given, the last one
                    // becomes fileListLoc.
                    for (uint i = 0; i < args.Length; i++)
                    {
                        switch (args[i])
                        {
                            case "/d":
                                IsShredder = false;
                                break;
                            case "/s":
                                IsShredder = true;
                                break;
                            case "/p":
                                IsProgress = true;
                                break;
                            case "/c":
                                IsConfirm = true;
                                break;
                            default:
                                if (args[i].StartsWith("/m:")) // overrides default overwrite method
                                    ShredMethod = args[i].Substring(3);
                                else
                                    fileListLoc = args[i].Replace("\"", "");
                                break;
                        }
                    }
                }
            }
            catch
            { }
           

            // just in case they went and used the older version's command line params
            IsConfirm = true;
            IsProgress = true;
            IsShredder = true;

            /*
             * WE only need to check if the file exists; no need to check the stuff above, since this should always be called as context menu
             */ 

            // check for list
            if (File.Exists(fileListLoc))
            {
                // Read with the system default code page; splitting on Environment.NewLine with
                // RemoveEmptyEntries drops blank lines.
                string conts = File.ReadAllText(fileListLoc, System.Text.Encoding.Default);
                string[] ContList = conts.Split(new string[] { Environment.NewLine },
                       StringSplitOptions.RemoveEmptyEntries);
 
                // is the file list valid?
                if (ContList.Length == 0)
                    Application.Exit();
 
                // add every listed path
                foreach (string cl in ContList)
                    addFiles(cl);
 
                // handle file counting/reporting features
                string strFolds = "";
                // An empty list also reaches here, because Application.Exit before Application.Run
                // does not leave Main; with counts of zero, fileCountStr stays empty, so the file
                // is deleted and no form opens. Counts include files found inside listed folders.
                if (FileList.Count == 1)
                    fileCountStr = "1 file";
                else if (FileList.Count > 0)
                    fileCountStr = FileList.Count + " files";
 
                if (DirectoryList.Count == 1)
                    strFolds = "this 1 folder";
                else if (DirectoryList.Count > 0)
                    strFolds = "these " + DirectoryList.Count + " folders";
 
                // For example, 2 folders and 5 files give "these 2 folders and 5 files", 1 file
                // alone gives "this 1 file", and 3 folders alone give "these 3 folders".
                if (fileCountStr != "")
                {
                    if (strFolds != "")
                        fileCountStr = strFolds + " and " + fileCountStr;
                    else if (FileList.Count == 1)
                        fileCountStr = "this " + fileCountStr;
                    else
                        fileCountStr = "these " + fileCountStr;
                }
                else
                    fileCountStr = strFolds;
 
                // Runs before the form opens, so the list file is gone even when no form is shown.
                File.Delete(fileListLoc); // chear up behind ourselves
                if (fileCountStr != "")
                {
                    // IsShredder is forced true after parsing, so strShred is set whenever a form
                    // opens.
                    if (IsShredder)
                        strShred = "and shred ";
                    Application.Run(new frmMain());
                }
            }
        }

        #region GetFiles
        /// <summary>
        /// Existing files are added as given. A directory is stored with a trailing backslash and
        /// only its immediate files are added, since Directory.GetFiles returns files only and
        /// subfolders are not visited. Paths that exist as neither are skipped.
        /// </summary>
        private static void addFiles(string path)
        {
            if (File.Exists(path))
            {
                FileList.Add(path);
            }
            else if (Directory.Exists(path))
            {
                // append the end slash if not already there 
                // for really tricky scripting purposes
                string dPath = path;
                if (!dPath.EndsWith("\\"))
                    dPath += "\\";
                DirectoryList.Add(dPath);  
                foreach (string s in Directory.GetFiles(dPath))
                    addFiles(s);
            }
        }
        #endregion


        #region Shredding
        public static bool IsConfirm
        {
            get { return bIsConfirm; }
            set { bIsConfirm = value; }
        }
        public static bool IsProgress
        {
            get { return bIsProgress; }
            set { bIsProgress = value; }
        }
        public static bool IsShredder
        {
            get { return bIsShredder; }
            set { bIsShredder = value; }
        }
        /// <summary>
        /// Path of the list file that Main reads and then deletes.
        /// </summary>
        public static string fileListLoc
        {
            get {return fList; }
            set {fList = value; }
        }
        /// <summary>
        /// Not set anywhere in this class.
        /// </summary>
        public static bool ParanoidMode
        {
            get { return paranoid; }
            set { paranoid = value; }
        }
        #endregion
    }
}
