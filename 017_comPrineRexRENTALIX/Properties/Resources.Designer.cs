// Strongly typed access to Properties/Resources.resx (the MainForm menu strip's APPS and DATA images).
namespace RENTALIX.Properties
{
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new global::System.Resources.ResourceManager("RENTALIX.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Drawing.Bitmap APPSBUTTON
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("APPSBUTTON"); }
        }

        internal static global::System.Drawing.Bitmap DATABUTTON
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("DATABUTTON"); }
        }
    }
}
