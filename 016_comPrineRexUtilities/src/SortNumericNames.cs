using System;
using System.IO;
using System.Collections;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// implements IComparer for C# to sort
	/// numeric string values (assumes a numeric file name without an extension)
	/// </summary>
	public class SortNumericNames : IComparer
	{
		private bool _isfilename;

		public SortNumericNames(bool isfilename)
		{
			_isfilename = isfilename;
		}

		int IComparer.Compare(Object x, Object y)
		{
			int i1, i2;
			if (_isfilename)
			{
				i1 = int.Parse(Path.GetFileNameWithoutExtension(x.ToString()));
				i2 = int.Parse(Path.GetFileNameWithoutExtension(y.ToString()));
			}
			else
			{
				i1 = int.Parse(x.ToString());
				i2 = int.Parse(y.ToString());
			}

			if (i1 > i2)
				return 1;
			else
				if (i1 < i2)
				return -1;
			else
				return 0;

		}
	}
}
