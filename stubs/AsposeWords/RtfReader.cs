// Stand-in for Aspose.Words (loading): reads RTF text into paragraphs and runs (bold, italic, size kept; table cells as tabs).
using System;
using System.Collections.Generic;
using System.Text;

namespace Aspose.Words
{
    internal static class RtfReader
    {
        private class State
        {
            public bool Skip, Bold, Italic;
            public double Size;
            public int UcSkip = 1;
            public State Copy() { return (State)MemberwiseClone(); }
        }

        /// <summary>
        /// Headers, footers, pictures, field codes and the font and color tables are dropped whole,
        /// whereas Aspose.Words loads headers and footers as HeaderFooter nodes and pictures as
        /// Shape nodes.
        /// </summary>
        private static readonly HashSet<string> SkipGroups = new HashSet<string>
        {
            "fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "headerl", "headerr", "headerf",
            "footerl", "footerr", "footerf", "fldinst", "listtable", "listoverridetable", "revtbl", "rsidtbl", "generator",
            "xmlnstbl", "mmathPr", "themedata", "colorschememapping", "latentstyles", "datastore", "object", "nonshppict"
        };

        public static void Read(string rtf, Document doc, Body body)
        {
            Stack<State> stack = new Stack<State>();
            State st = new State();
            Paragraph para = new Paragraph(doc);
            StringBuilder text = new StringBuilder();
            // Hex escapes are always decoded as code page 1252, so \ansicpg and font charsets are
            // ignored, whereas Aspose.Words honors them.
            Encoding ansi = Encoding.GetEncoding(1252);
            int skipchars = 0;

            Action flush = () =>
            {
                if (text.Length > 0)
                {
                    Font f = new Font { Bold = st.Bold, Italic = st.Italic, Size = st.Size };
                    para.AppendChild(new Run(doc, text.ToString(), f));
                    text.Length = 0;
                }
            };
            Action endpara = () =>
            {
                flush();
                body.AppendChild(para);
                para = new Paragraph(doc);
            };
            Action<char> add = ch =>
            {
                if (skipchars > 0) { skipchars--; return; }
                if (!st.Skip) text.Append(ch);
            };

            int i = 0;
            while (i < rtf.Length)
            {
                char c = rtf[i];
                if (c == '{')
                {
                    flush();
                    stack.Push(st);
                    st = st.Copy();
                    i++;
                }
                else if (c == '}')
                {
                    flush();
                    if (stack.Count > 0) st = stack.Pop();
                    i++;
                }
                else if (c == '\\')
                {
                    i++;
                    if (i >= rtf.Length) break;
                    char n = rtf[i];
                    if (n == '\\' || n == '{' || n == '}') { add(n); i++; continue; }
                    if (n == '*') { st.Skip = true; i++; continue; }
                    if (n == '~') { add(' '); i++; continue; }
                    if (n == '-' || n == '_') { i++; continue; }
                    if (n == '\r' || n == '\n') { if (!st.Skip) endpara(); i++; continue; }
                    if (n == '\'')
                    {
                        string hex = rtf.Substring(i + 1, Math.Min(2, rtf.Length - i - 1));
                        i += 3;
                        add(ansi.GetString(new byte[] { Convert.ToByte(hex, 16) })[0]);
                        continue;
                    }
                    int start = i;
                    while (i < rtf.Length && char.IsLetter(rtf[i])) i++;
                    string word = rtf.Substring(start, i - start);
                    int pstart = i;
                    if (i < rtf.Length && (rtf[i] == '-' || char.IsDigit(rtf[i])))
                    {
                        i++;
                        while (i < rtf.Length && char.IsDigit(rtf[i])) i++;
                    }
                    string ps = rtf.Substring(pstart, i - pstart);
                    bool has = ps.Length > 0;
                    int param = has ? int.Parse(ps) : 0;
                    if (i < rtf.Length && rtf[i] == ' ') i++;

                    if (SkipGroups.Contains(word)) { flush(); st.Skip = true; continue; }
                    if (st.Skip) continue;
                    switch (word)
                    {
                        case "par": case "row": endpara(); break;
                        case "sect": case "page": endpara(); break;
                        case "line": add('\v'); break;
                        case "tab": case "cell": add('\t'); break;
                        case "b": flush(); st.Bold = !has || param != 0; break;
                        case "i": flush(); st.Italic = !has || param != 0; break;
                        case "fs": flush(); st.Size = param / 2.0; break;
                        case "plain": flush(); st.Bold = false; st.Italic = false; st.Size = 0; break;
                        case "uc": st.UcSkip = param; break;
                        case "u":
                            add((char)(param < 0 ? param + 65536 : param));
                            skipchars = st.UcSkip;
                            break;
                        case "emdash": add('\u2014'); break;
                        case "endash": add('\u2013'); break;
                        case "bullet": add('\u2022'); break;
                        case "lquote": add('\u2018'); break;
                        case "rquote": add('\u2019'); break;
                        case "ldblquote": add('\u201C'); break;
                        case "rdblquote": add('\u201D'); break;
                    }
                }
                else
                {
                    if (c != '\r' && c != '\n') add(c);
                    i++;
                }
            }
            flush();
            if (para.HasChildNodes) body.AppendChild(para);
        }
    }
}
