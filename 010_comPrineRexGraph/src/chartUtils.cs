/*
 * Static helpers that copy a chart to the clipboard, print it, run page setup and save it as a
 * bitmap. Each helper has two overloads: one for the wrapper Chart, which is cast to ChartCore,
 * and one for the WinForms Chart. The two groups share the static PrinterSettings values. Print
 * and PrintSetup push margins, colour forcing and orientation onto the chart's printer first, and
 * a confirmed PrintSetup writes the chosen margins and orientation back so a later Print uses
 * them. Errors are swallowed or sent to an optional ErrorLogger, and only Print also warns the
 * user.
 */
namespace com.PrineRex.Graph
{
	using System;
	using System.Windows.Forms;
	using System.IO;
	using System.Drawing;
	using com.PrineRex.Utilities;
    using SoftwareFX.ChartFX;
    using SoftwareFX.ChartFX.Wrapper;

	/// <summary>
	/// Holds no state; every member is static, so the constructor serves no purpose.
	/// </summary>
	internal class chartUtils
	{
		#region Constructor
		//Constructor
		public chartUtils()
		{
		}
		#endregion

		#region CopyClipboard

		//Method to copy a chart to the clipboard
		public static void CopyClipBoard(ref SoftwareFX.ChartFX.Wrapper.Chart chart1)
		{
			try
			{
				// The chart is exported as a 24-bit bitmap into memory and loaded into a Bitmap
				// for the clipboard, so no temporary file is needed.
				using (MemoryStream mS = new MemoryStream())
				{
					((ChartCore)chart1).Export(ChartFX.WinForms.FileFormat.Bmp24, mS);
					// Export leaves the stream positioned at its end, so it must be rewound or the
					// Bitmap constructor would find no image data.
					mS.Position = 0;
					System.Windows.Forms.Clipboard.SetImage(new Bitmap(mS));
				}
			}
			catch
			{
				// Any failure in exporting or setting the clipboard is ignored silently: nothing
				// is logged and no message is shown.
				return;
			}
		}
		#endregion

		#region CopyClipboard 2

		//second method to copy a chart to the clipboard
		public static void CopyClipBoard(ref ChartFX.WinForms.Chart chart1)
		{
			try
			{
				using (MemoryStream mS = new MemoryStream())
				{
					// Same flow as the wrapper overload, but the WinForms chart exports directly
					// without a cast.
					chart1.Export(ChartFX.WinForms.FileFormat.Bmp24, mS);
					mS.Position = 0;
					System.Windows.Forms.Clipboard.SetImage(new Bitmap(mS));
				}
			}
			catch
			{
				return;
			}
		}
		#endregion

		#region Print
		//Method to print a graph
		public static void Print(ref ChartFX.WinForms.Chart chart1, bool preview, ErrorLogger errorlogger)
		{
			try
			{
				//set printer settings
				chart1.Printer.Margins = PrinterSettings.PaperMargins;
				chart1.Printer.ForceColors = PrinterSettings.ForceColor;
				// PaperOrientation is stored as the wrapper Orientation enum and has to be mapped
				// onto the WinForms PageOrientation. A value that is neither Landscape nor
				// Portrait leaves the printer's current orientation unchanged.
				if (PrinterSettings.PaperOrientation == SoftwareFX.ChartFX.Wrapper.Orientation.Landscape)
				{
                    chart1.Printer.Orientation = ChartFX.WinForms.PageOrientation.Landscape;
				}
				if (PrinterSettings.PaperOrientation == SoftwareFX.ChartFX.Wrapper.Orientation.Portrait)
				{
                    chart1.Printer.Orientation = ChartFX.WinForms.PageOrientation.Portrait;
				}

				// A true preview opens the print preview; otherwise the print dialog lets the user
				// pick a printer and print.
				if (preview)
				{
					chart1.Printer.PrintPreview();
				}
				else
				{
					chart1.Printer.PrintDialog();
				}
			}
			catch (Exception ex)
			{
				// The logger is optional; with null the warning box is still shown.
				if(errorlogger != null)
				{
					errorlogger.Add("Unable to print", ex, ErrorLogger.ErrorType.Error, "General:Print");
				}
				MessageBox.Show("Unable to print graph!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}
		//Method to print a graph
		public static void Print(ref SoftwareFX.ChartFX.Wrapper.Chart chart1, bool preview, ErrorLogger errorlogger)
		{
			try
			{
				//set printer settings
				((ChartCore)chart1).Printer.Margins = PrinterSettings.PaperMargins;
				((ChartCore)chart1).Printer.Orientation = PrinterSettings.PaperOrientation;
				((ChartCore)chart1).Printer.ForceColors = PrinterSettings.ForceColor;
				// The preview goes through the underlying ChartFX7Object's printer, while the
				// dialog uses the wrapper's Printer.
				if (preview)
				{
                    ((ChartCore)chart1).ChartFX7Object.Printer.PrintPreview();
				}
				else
				{
					((ChartCore)chart1).Printer.PrintDialog();
				}
			}
			catch (Exception ex)
			{
				if(errorlogger != null)
				{
					errorlogger.Add("Unable to print", ex, ErrorLogger.ErrorType.Error, "General:Print");
				}
				MessageBox.Show("Unable to print graph!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		#endregion

		#region PrintSetup

		//Method allowing printer setup
		public static void PrintSetup(ref SoftwareFX.ChartFX.Wrapper.Chart chart1, ErrorLogger errorlogger)
		{
			try
			{
				//set printer setup
				((ChartCore)chart1).Printer.ForceColors = PrinterSettings.ForceColor;
				((ChartCore)chart1).Printer.Margins = PrinterSettings.PaperMargins;
				((ChartCore)chart1).Printer.Orientation = PrinterSettings.PaperOrientation;
				// Settings are stored back only when the user confirms with OK. On cancel
				// PrinterSettings is left alone, though the chart's printer keeps the values
				// pushed above. ForceColors is never read back.
				if (DialogResult.OK == ((ChartCore)chart1).Printer.PageSetup())
				{
					PrinterSettings.PaperMargins = ((ChartCore)chart1).Printer.Margins;
					PrinterSettings.PaperOrientation = ((ChartCore)chart1).Printer.Orientation;
				}
			}
			catch (Exception ex)
			{
				// Unlike Print, page-setup failures show no message box.
				if(errorlogger != null)
				{
					errorlogger.Add("Unable to do page setup", ex, ErrorLogger.ErrorType.Error, "PageSet");
				}
			}
		}

		//Method allowing printer setup
		public static void PrintSetup(ref ChartFX.WinForms.Chart chart1, ErrorLogger errorlogger)
		{
			try
			{
				// define PaperMargins
				chart1.Printer.Margins = PrinterSettings.PaperMargins;
				//define ForceColors
				chart1.Printer.ForceColors = PrinterSettings.ForceColor;
				//define PaperOrientation
				if (PrinterSettings.PaperOrientation == SoftwareFX.ChartFX.Wrapper.Orientation.Landscape)
				{
                    chart1.Printer.Orientation = ChartFX.WinForms.PageOrientation.Landscape;
				}
				if (PrinterSettings.PaperOrientation == SoftwareFX.ChartFX.Wrapper.Orientation.Portrait)
				{
                    chart1.Printer.Orientation = ChartFX.WinForms.PageOrientation.Portrait;
				}
				if (DialogResult.OK == chart1.Printer.PageSetup())
				{
					PrinterSettings.PaperMargins = chart1.Printer.Margins;
					// The result is converted back to the wrapper enum by defaulting to Portrait
					// and switching to Landscape only if the chart reports Landscape.
					PrinterSettings.PaperOrientation = SoftwareFX.ChartFX.Wrapper.Orientation.Portrait;
                    if (chart1.Printer.Orientation == ChartFX.WinForms.PageOrientation.Landscape)
					{
						PrinterSettings.PaperOrientation = SoftwareFX.ChartFX.Wrapper.Orientation.Landscape;
					}
				}
			}
			catch (Exception ex)
			{
				if(errorlogger != null)
				{
					errorlogger.Add("Unable to do page setup", ex, ErrorLogger.ErrorType.Error, "PageSet");
				}
			}
		}
		#endregion

		#region SaveAsBitmap

		//Method saving chart as bitmap
		public static void SaveAsBitmap(ref SoftwareFX.ChartFX.Wrapper.Chart chart1, ErrorLogger errorlogger)
		{
			try
			{
			string strFileName = "";
			//save graph as bitmap
			SaveFileDialog saveFileDlg = new SaveFileDialog();
			saveFileDlg.Filter = "Bitmap (*.bmp)|*.bmp";
			saveFileDlg.RestoreDirectory = true;
			// The file name is read and the export run only on OK, so a cancelled dialog does
			// nothing. The filter offers only .bmp, and RestoreDirectory puts the working
			// directory back after the dialog closes.
			if (saveFileDlg.ShowDialog() == DialogResult.OK)
			{
				strFileName = saveFileDlg.FileName;
				((ChartCore)chart1).Export(SoftwareFX.ChartFX.Wrapper.FileFormat.Bmp24, strFileName);
			}
			}
			catch (Exception ex)
			{
				if(errorlogger != null)
				{
					errorlogger.Add("Unable to Save To Image", ex, ErrorLogger.ErrorType.Error, "General:SaveImage");
				}
			}
		}

		//Method saving chart as bitmap
        public static void SaveAsBitmap(ref ChartFX.WinForms.Chart chart1, ErrorLogger errorlogger)
		{
			try
			{
			string strFileName = "";
			//save graph as bitmap
			SaveFileDialog saveFileDlg = new SaveFileDialog();
			saveFileDlg.Filter = "Bitmap (*.bmp)|*.bmp";
			saveFileDlg.RestoreDirectory = true;
			if (saveFileDlg.ShowDialog() == DialogResult.OK)
			{
				strFileName = saveFileDlg.FileName;
                // Uses the WinForms FileFormat, whereas the wrapper overload passes the wrapper
                // FileFormat to ChartCore.Export.
                chart1.Export(ChartFX.WinForms.FileFormat.Bmp24, strFileName);
			}
			}
			catch (Exception ex)
			{
				if(errorlogger != null)
				{
					errorlogger.Add("Unable to Save To Image", ex, ErrorLogger.ErrorType.Error, "General:SaveImage");
				}
			}
		}
		#endregion
	}
}
