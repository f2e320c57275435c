/*
 * Shows a confirmation dialog whose text and progress range come from static state on Program,
 * then deletes the listed paths. Yes overwrites each listed file first when shredding is on, then
 * deletes it, then removes each listed folder with everything inside it. The bar steps once per
 * item, and the form closes when the last item is done. When confirmation is off, the Shown
 * handler runs the Yes path at once, so the window shows only progress.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace MultiTrashHelper
{
    public partial class frmMain : Form
    {
        public frmMain()
        {
            InitializeComponent();
            lblQuestion.Text = "Are you sure you want to delete " + Program.strShred + Program.fileCountStr + "?";
            pbProgress.Visible = Program.IsProgress;
            // Each file and each folder does one PerformStep with Step 1, so the bar fills exactly
            // at the last item: 3 files and 1 folder give a Maximum of 4.
            pbProgress.Maximum = Program.FileList.Count + Program.DirectoryList.Count;
        }

        private void frmMain_Shown(object sender, EventArgs e)
        {
            // Shown fires only once, on first display, so the work starts without a click and runs
            // only once.
            if (!Program.IsConfirm)
                btnYes_Click(sender, e);
        }

        private void btnYes_Click(object sender, EventArgs e)
        {
            foreach (string file in Program.FileList)
            {
                if (Program.IsShredder)
                    Shred(file);
                // The passes run and flush before the delete, so they land on the file's data
                // while its name still exists.
                File.Delete(file);
                pbProgress.PerformStep();
                // The loops block the message loop, so without Update the bar would not repaint
                // until they end.
                pbProgress.Update();
            }
            // a folder goes with whatever it still holds, subfolders included
            foreach (string dir in Program.DirectoryList)
            {
                Directory.Delete(dir, true);
                pbProgress.PerformStep();
                pbProgress.Update();
            }
            Close();
        }

        private void btnNo_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Overwrites the whole file once per character of Program.ShredMethod: '1' with 0xFF
        /// bytes, 'r' with random bytes, any other with zero bytes. Each pass reaches the disk
        /// before the next begins.
        /// </summary>
        private static void Shred(string file)
        {
            Random random = new Random();
            byte[] buffer = new byte[65536];
            using (FileStream fs = new FileStream(file, FileMode.Open, FileAccess.Write))
            {
                long length = fs.Length;
                foreach (char pass in Program.ShredMethod)
                {
                    // For 'r' this fill is replaced chunk by chunk below; for '1' and other passes
                    // it is written as is.
                    for (int i = 0; i < buffer.Length; i++)
                        buffer[i] = pass == '1' ? (byte)0xFF : (byte)0;
                    fs.Position = 0;
                    for (long done = 0; done < length; done += buffer.Length)
                    {
                        if (pass == 'r')
                            random.NextBytes(buffer);
                        // The last chunk is cut to what remains: a 70000-byte file gets 65536
                        // bytes, then 4464.
                        fs.Write(buffer, 0, (int)Math.Min(buffer.Length, length - done));
                    }
                    fs.Flush(true);
                }
            }
        }
    }
}
