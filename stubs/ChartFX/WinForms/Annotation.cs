// Stand-in for ChartFX (ChartFX.WinForms.Annotation): the annotation extension; it keeps a list of annotations
// and the visibility of its tool bar.
using System.Collections.Generic;

namespace ChartFX.WinForms.Annotation
{
	public partial class Annotations
	{
		public DockableBar ToolBar { get; } = new DockableBar();
		public List<object> List { get; } = new List<object>();
		public bool EnableUI { get; set; }
	}
}
