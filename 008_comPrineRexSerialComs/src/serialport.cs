/*
 * Validates serial strings and the codes paired with them. The constructor fills four tables, each
 * mapping the digits 0 to 9 to a four-letter group. Send rebuilds the expected code from the
 * serial's digits and these tables, then compares it group by group. Two digits inside the serial
 * encode feature flags, which IsAvailable_COM, IsCOMPlus and Length_COM read through GetBit.
 * FindUSBDriver checks a separate 18-character format against a product mask and returns a port
 * number from its letter.
 */
using System;
using System.Collections;

namespace com.PrineRex.SerialComs
{
	public class SerialPort
	{
		/// <summary>
		/// Each table is keyed by a digit from 0 to 9; Send reads one group from each table.
		/// </summary>
		private Hashtable _block1 = new Hashtable();

		private Hashtable _block2 = new Hashtable();

		private Hashtable _block3 = new Hashtable();

		private Hashtable _block4 = new Hashtable();

		public SerialPort()
		{
			_block1.Add(0, "FVNY");
			_block1.Add(1, "OBDG");
			_block1.Add(2, "KDGJ");
			_block1.Add(3, "CZEX");
			_block1.Add(4, "MJZY");
			_block1.Add(5, "URBL");
			_block1.Add(6, "AIWS");
			_block1.Add(7, "CLEN");
			_block1.Add(8, "HPFO");
			_block1.Add(9, "TAXQ");

			_block2.Add(0, "ARDJ");
			_block2.Add(1, "FYZV");
			_block2.Add(2, "GOAR");
			_block2.Add(3, "SCQB");
			_block2.Add(4, "VPHL");
			_block2.Add(5, "MNJW");
			_block2.Add(6, "KBPG");
			_block2.Add(7, "NIXC");
			_block2.Add(8, "MEDQ");
			_block2.Add(9, "UEFT");

			_block3.Add(0, "JJEZ");
			_block3.Add(1, "ZHKZ");
			_block3.Add(2, "QQJL");
			_block3.Add(3, "RCIR");
			_block3.Add(4, "OGOV");
			_block3.Add(5, "QPPO");
			_block3.Add(6, "VPDV");
			_block3.Add(7, "XBTX");
			_block3.Add(8, "FLML");
			_block3.Add(9, "ASSN");

			_block4.Add(0, "SEZA");
			_block4.Add(1, "BHQP");
			_block4.Add(2, "AWIP");
			_block4.Add(3, "NXLT");
			_block4.Add(4, "NZEH");
			_block4.Add(5, "ADEO");
			_block4.Add(6, "PAOR");
			_block4.Add(7, "DEAA");
			_block4.Add(8, "ABBN");
			_block4.Add(9, "RZSG");
		}

		/// <summary>
		/// Parses the characters at positions 6 and 7 as a decimal byte, so "12" gives 0x0C. A
		/// short serial, a non-digit or a value over 255 all give 0.
		/// </summary>
		private byte GetBit(string serial)//获取接口位标识
		{
			try
			{
				int index = 6;
				if(serial.Length >= index)
				{
					string buf = "" + serial[index];
					return byte.Parse(buf + serial[index + 1]);
				}
			}
			catch
			{
			}
			return 0;
		}

		public bool IsAvailable_COM(string serial)//判断是否可用
		{
			byte i = GetBit(serial);
			// Bit 0x04 or bit 0x01 makes the serial available; IsCOMPlus tests bit 0x01 alone.
			if ((i & 0x04) > 0)
				return true;
			if ((i & 0x01) > 0)
				return true;
			return false;
		}

		public bool IsCOMPlus(string serial)
		{
			if ((GetBit(serial) & 0x01) > 0)
				return true;
			return false;
		}

		public int Length_COM(string serial)//获取端口数量
		{
			byte bit = GetBit(serial);
			int length = 0;
			// Later checks overwrite earlier ones, so 0x10 gives 2, 0x18 gives 5, and any value
			// with 0x20 set gives 12.
			if ((bit & 0x08) == 8)
			{
				length = 1;
			}

			if ((bit & 0x10) == 0x10)
			{
				length = 2;
			}

			if ((bit & 0x18) == 0x18)
			{
				length = 5;
			}

			if ((bit & 0x20) == 0x20)
			{
				length = 12;
			}
			return length;
		}

		public bool Send(string serial, string code)
		{
			try
			{
				string subCode0 = code.Substring(0, 4);
				string subCode1 = code.Substring(4, 4);
				string subCode2 = code.Substring(8, 4);
				string subCode3 = code.Substring(12, 4);

				char[] stb = serial.ToCharArray();
				int cont = 0;
				int max = 0;
				// Every character must be a digit, or int.Parse throws and Send returns false;
				// cont is the digit sum and max is the largest digit.
				foreach (char i in stb)
				{
					int j = int.Parse("" + i);
					if (j > max)
						max = j;
					cont += j;
				}
				string numIndex = cont.ToString();
				int index = cont * max;
				string numCode = index.ToString();

				// A sum of 27 with max 9 gives indices 2 and 7 from "27", then 4 and 3 from "243".
				// A single-digit product throws here, so Send returns false.
				int codeindex0 = int.Parse(numIndex.Substring(0, 1));
				int codeindex1 = int.Parse(numIndex.Substring(numIndex.Length - 1, 1));
				int codeindex2 = int.Parse(numCode.Substring(1, 1));
				int codeindex3 = int.Parse(numCode.Substring(numCode.Length - 1, 1));

				string code0 = (string)_block1[codeindex0];
				string code1 = (string)_block2[codeindex1];
				string code2 = (string)_block3[codeindex2];
				string code3 = (string)_block4[codeindex3];
				if (code0.CompareTo(subCode0) != 0)
					return false;
				if (code1.CompareTo(subCode1) != 0)
					return false;
				if (code2.CompareTo(subCode2) != 0)
					return false;
				if (code3.CompareTo(subCode3) != 0)
					return false;
				return true;
			}
			catch
			{
				return false;
			}
		}

		public int FindUSBDriver(string str, int product)
		{
			try
			{
				if (str[8] == '5')
				{
					// The key must be 18 characters long with '-' at position 7; the letter at
					// position 9 gives the port, so 'A' is 1 and 'B' is 2.
					if (str.Length != 18 || str[7] != '-' || str[8] != '5')
						return 0;
					int portIndex = str[9] - 'A' + 1;

					int i = int.Parse(str.Substring(0, 6));
					string subString1 = str.Substring(10, 4);
					string subString2 = str.Substring(14, 4);

					int j = int.Parse(subString1, System.Globalization.NumberStyles.AllowHexSpecifier);
					// Every bit of product must also be set in the hex value taken from characters
					// 10 to 13.
					if ((product & j) != product)
						return 0;
					int k = i ^ j;
					// Characters 1 to 4 of the uppercase hex XOR must match characters 14 to 17. A
					// hex string shorter than five characters throws, which returns 0.
					if (k.ToString("X").Substring(1, 4).CompareTo(subString2) != 0)
					{
						return 0;
					}
					else
					{
						return portIndex;
					}
				}
				else
				{
					return 0;
				}
			}
			catch
			{
				return 0;
			}
		}
	}
}
