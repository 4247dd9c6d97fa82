/*
 * Wraps a Windows Forms Keys value so it can be hashed and compared by key code, and Equals
 * compares any object's hash code with that code.
 */
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
	public class AcceleratorKey
	{
		private Keys key_;
		public AcceleratorKey()
		{

		}

		public AcceleratorKey(Keys key)
		{
			key_ = key;
		}

		public Keys Key
		{
			get{return key_;}
			set{key_ = value;}
		}

		public override int GetHashCode()
		{
			return (int)key_;
		}

		public override bool Equals(object obj)
		{
			if (obj.GetHashCode() == (int)key_)
				return true;

			return false;
		}

	}
}
