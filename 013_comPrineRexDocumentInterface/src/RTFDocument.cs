using System;
using System.IO;
using System.Text;

namespace com.PrineRex.DocumentInterface
{
	/// <summary>
	/// A small RTF document built from paragraphs of text.
	/// </summary>
	public class RTFDocument
	{
		private const string _STNDFONT = "Microsoft Sans Serif";

		private StringBuilder _body = new StringBuilder();

		/// <summary>
		/// Starts a new, empty document.
		/// </summary>
		/// <param name="filename">Unused: documents always start blank.</param>
		/// <returns>Success</returns>
		public bool StartNewDocument(string filename)
		{
			_body = new StringBuilder();

			return true;
		}

		/// <summary>
		/// Adds a paragraph of text.
		/// </summary>
		/// <param name="text">Text.</param>
		/// <param name="font">Font.</param>
		public void AddParagraphText(string text, FontType font)
		{
			int size = 20;
			string extra = "";

			switch (font)
			{
				case FontType.Heading:
				case FontType.Heading1:
				case FontType.head1:
				case FontType.HeadingSuper:
				case FontType.EmphasisS2: size = 32; extra = @"\b"; break;
				case FontType.Heading2:
				case FontType.head2:
				case FontType.Heading20: size = 28; extra = @"\b"; break;
				case FontType.Heading3:
				case FontType.Heading4:
				case FontType.Heading16:
				case FontType.head3:
				case FontType.SubHeading:
				case FontType.EmphasisS3: size = 24; extra = @"\b"; break;
				case FontType.Small: size = 16; break;
				case FontType.Italic: extra = @"\i"; break;
			}

			_body.Append(@"\pard\plain\ql\f0\fs" + size + extra + " " + Escape(text) + @"\par");
			_body.AppendLine();
		}

		/// <summary>
		/// Adds an empty paragraph.
		/// </summary>
		public void AddParagraphBreak()
		{
			_body.AppendLine(@"\pard\plain\f0\fs20\par");
		}

		/// <summary>
		/// The whole document as RTF.
		/// </summary>
		public string RTF
		{
			get
			{
				return @"{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0\fswiss\fcharset0 " + _STNDFONT + ";}}" + Environment.NewLine
					+ _body.ToString() + "}";
			}
		}

		/// <summary>
		/// Saves the document.
		/// </summary>
		/// <param name="filename">File to write.</param>
		/// <returns>Success</returns>
		public bool Save(string filename)
		{
			// every character past ASCII is escaped
			File.WriteAllText(filename, RTF, Encoding.ASCII);
			return true;
		}

		private static string Escape(string text)
		{
			StringBuilder sb = new StringBuilder();
			foreach (char ch in text ?? "")
			{
				if ((ch == '\\') || (ch == '{') || (ch == '}')) sb.Append('\\').Append(ch);
				else if (ch == '\n') sb.Append(@"\line ");
				else if (ch == '\r') { }
				else if (ch == '\t') sb.Append(@"\tab ");
				else if (ch > 127) sb.Append(@"\u" + (short)ch + "?");
				else sb.Append(ch);
			}
			return sb.ToString();
		}
	}
}
