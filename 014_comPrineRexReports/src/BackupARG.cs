/*
 * Backs up and restores the ARG customization folder as a single .arx zip archive, using message
 * boxes and file dialogs to drive each step. Both methods get the same folder from
 * RegistryRelated, passing a path under the Documents folder ending in PrineRex\Advanced Report
 * Generator as the second argument. A backup zips that folder as a whole, so a restore extracts
 * into its parent to put the folder back in place. Before restoring, the current folder is zipped
 * to ARG_AutoBackup.arx under the roaming application data folder. Exceptions are logged through
 * the supplied ErrorLogger at MEDIUM with the BACKUPARG tag and reported in a warning box rather
 * than passed to the caller.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Windows.Forms;
using com.PrineRex.Utilities;
using Rebex.IO.Compression;

namespace com.PrineRex.Reports
{
    /// <summary>
    /// Supplies backup and restore features for ARG data.
    /// </summary>
    public class BackupARG
    {
        /// <summary>
        /// Shows a notice, asks for a target file, replaces any existing file there and zips the
        /// ARG folder into it. It returns early, with nothing written, if the notice or the save
        /// dialog is cancelled.
        /// </summary>
        public static void DoBackup(ErrorLogger logger)
        {
            try
            {
                // Cancel on this notice aborts before any dialog or file work; OK continues.
                if (DialogResult.Cancel == MessageBox.Show("You are about to create a backup/portable file of all your " +
                    "ARG customizations which you can then transfer to another PC.", "Backup", MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1))
                    return;       

	            SaveFileDialog d = new SaveFileDialog();
                // AddExtension lets the dialog add the .arx extension to a name typed without one.
                d.AddExtension = true;
                d.Filter = "ARX (*.arx)|*.arx";
                d.RestoreDirectory = true;
                d.CheckFileExists = false;
                // OverwritePrompt makes the user confirm replacing an existing archive; the old
                // file is then removed below.
                d.OverwritePrompt = true;
	            if (DialogResult.Cancel == d.ShowDialog())
                    return;

                string zippath = d.FileName;

                FileInfo info = new FileInfo(zippath);
                // An existing file is deleted so OpenOrCreate starts a fresh archive instead of
                // opening the old one. Its attributes are reset first because deleting a read-only
                // file throws.
                if (info.Exists)
                {
                    info.Attributes = FileAttributes.Normal; //got a readonly CD ???
                    info.Delete();
                }
	            ZipArchive za = new ZipArchive(zippath, ArchiveOpenMode.OpenOrCreate);

                string destpath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\PrineRex\Advanced Report Generator\";
                // The cast accepts a string or null; any other returned type throws and lands in
                // the catch below.
                string frompath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory", destpath);
                // Adds the folder itself, not just its contents, which is why DoRestore extracts
                // one level up.
                za.Add(frompath, null);

                za.Close();
                MessageBox.Show("ARG archive saved. You may now transfer the file to another PC.", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
	            logger.Add("Error backing up ARG files.", ex, ErrorLogger.ErrorType.MEDIUM, "BACKUPARG");
                MessageBox.Show("Could not create backup file!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Works in a fixed order: confirm, pick an archive, confirm the overwrite, save a recovery
        /// copy of the current folder, then extract over it. Any answer other than OK or Yes
        /// returns with nothing changed.
        /// </summary>
        public static void DoRestore(ErrorLogger logger)
        {
            try
            {
                if (DialogResult.Cancel == MessageBox.Show("You are about to restore a backup/portable file of all your " +
                    "ARG customizations.", "Restore", MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1))
                    return;  

	            OpenFileDialog d = new OpenFileDialog();
                d.AddExtension = true;
                d.Filter = "ARX (*.arx)|*.arx";
                d.RestoreDirectory = true;
	            if (DialogResult.Cancel == d.ShowDialog())
                    return;

                string zippath = d.FileName;               
                string destpath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\PrineRex\Advanced Report Generator\";
                string baspath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory", destpath);
                
                // Only Yes goes on; No and Cancel both abort.
                if (DialogResult.Yes != MessageBox.Show("Continue with Restore? This will overwrite all current customizations and files. Logged data files (Locations) are not effected. Continue?", "Restore", 
                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1))
                    return;  

                //zip current to autobackup.arx
                string recoveryfile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\ARG_AutoBackup.arx";
                FileInfo info = new FileInfo(recoveryfile);
                // Only one recovery copy is kept, because the previous one is replaced on every
                // restore.
                if (info.Exists)
                {
                    info.Delete(); //should be ok as its not in any protected dir
                }
                // The recovery copy is best effort: a failure here is logged and the restore still
                // goes ahead.
                try
                {
                    ZipArchive backupfile = new ZipArchive(recoveryfile, ArchiveOpenMode.OpenOrCreate);
                    backupfile.Add(baspath, null);
                    backupfile.Close();
                }
                catch(Exception ex)
                {
                    logger.Add("Error making pre-load backup files", ex, ErrorLogger.ErrorType.MEDIUM, "BACKUPARG");
                }

                ZipArchive za = new ZipArchive(zippath, ArchiveOpenMode.OpenForExtraction);

                baspath = DirectoryRelated.GetParentPath(baspath); //one back bcoz the archive has the folder in it and need to overwrite it

                // Attributes under the target are reset to Normal before extracting, so
                // OverwriteAll is not stopped by read-only files.
                FileRelated.RecurseFileAttributes(baspath, FileAttributes.Normal);
                za.ExtractAll(baspath, Rebex.IO.TransferMethod.Copy, Rebex.IO.ActionOnExistingFiles.OverwriteAll);                
                
                za.Close();
                MessageBox.Show("ARG archive restored.", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                logger.Add("Error restoring ARG files.", ex, ErrorLogger.ErrorType.MEDIUM, "BACKUPARG");
                MessageBox.Show("Could not restore backup file!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
