/*
 * Converts plain text to RTF through RTFDocument and detects whether a string already holds RTF.
 */
using System;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
    public class RTFConverter
    {
        public RTFConverter()
        {

        }

        public static string StringToRTF(string input)
        {
            RTFDocument doc = new RTFDocument();
            doc.StartNewDocument(null);
            // The text goes in as a single NORMAL paragraph of a new document.
            doc.AddParagraphText(input, FontType.NORMAL);
            return doc.RTF;
        }

        public static bool IsRTF(string input)
        {
            // Case-insensitive search for the {\rtf1\ marker anywhere in the text, not only at its
            // start; a null input throws.
            if (input.ToLower().Contains(
                (@"{\" + @"rtf1\")))   //0.1.4 bug fixed CODE will find 'circa'            
                return true;
            
            return false;
        }
    }
}
