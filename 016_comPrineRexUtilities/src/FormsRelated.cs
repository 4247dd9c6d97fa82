using System;
using System.Drawing;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    public class FormsRelated
    {
        /// <summary>
        /// The settings every dialog of the programs shares: the standard font, the program's icon,
        /// a fixed frame without maximize, centred on its owner.
        /// </summary>
        public static void StandardFormSettings(Form form)
        {
            form.Font = FontManager.GetFont(FontManager.FontSize.Small);
            form.FormBorderStyle = FormBorderStyle.FixedDialog;
            form.MaximizeBox = false;
            form.StartPosition = FormStartPosition.CenterParent;
            try
            {
                string exe = Application.ExecutablePath;
                if (exe != null && exe.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                    form.Icon = Icon.ExtractAssociatedIcon(exe);
            }
            catch { }
        }
    }
}
