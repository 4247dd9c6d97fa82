using System;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.Utilities;

namespace com.PrineRex.Shared.ReleaseNotes
{
	/// <summary>
	/// The release notes (ReleaseNotes.txt beside the program) are shown once for each program
	/// version; the version last shown is kept as ReleaseNotesShown.
	/// </summary>
	public class ReleaseNotes
	{
		/// <summary>
		/// The lines to show, or null when this version's notes were shown already or there are none.
		/// </summary>
		public static string[] NotesToShow(out string filepath)
		{
			filepath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "ReleaseNotes.txt");
			string shown = RegistryRelated.GetRENTALIXRegistryItem("ReleaseNotesShown", "").ToString();
			if (shown == Application.ProductVersion || !File.Exists(filepath))
				return null;
			string[] lines = File.ReadAllLines(filepath);
			return lines.Length > 0 ? lines : null;
		}

		/// <summary>Shows the notes when there are any to show and marks them shown.</summary>
		public static void TryReleaseNotes()
		{
			string filepath;
			string[] lines = NotesToShow(out filepath);
			if (lines == null)
				return;
			RegistryRelated.WriteRENTALIXRegistryItem("ReleaseNotesShown", Application.ProductVersion);
			MessageBox.Show(String.Join("\r\n", lines), "Release Notes " + Application.ProductVersion, MessageBoxButtons.OK, MessageBoxIcon.Information);
		}
	}
}
