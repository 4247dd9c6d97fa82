using System;
using System.Drawing;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    public class FormsRelated
    {
        /// <summary>
        /// The settings every window of the programs shares: the program's own icon, shown in the
        /// task bar. Size, frame and font stay as each form's designer set them.
        /// </summary>
        public static void StandardFormSettings(Form form)
        {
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
