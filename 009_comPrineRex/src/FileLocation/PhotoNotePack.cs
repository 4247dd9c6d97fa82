/*
 * Holds an image together with a caption and a timestamp.
 */
using System;
using System.Drawing;

namespace com.PrineRex.FileLocation
{
	public struct PhotoNotePack
	{
        public Image image;
        public string caption;
        public DateTime timestamp;
	}
}
