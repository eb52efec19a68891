// Stand-in for the format conversion / printing engine (COM library CFFMTMODLib): the printed editions, written as
// a plain PDF 1.4 document of text lines (A4 pages, Courier 9 pt, WinAnsi characters; others print as '?').
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace CFFMTMODLib
{
    internal static class PdfWriter
    {
        #region Constants
        private const int _LINES_PER_PAGE_ = 70;
        private const int _CHARS_PER_LINE_ = 95;
        #endregion

        public static void Write(string p_strFile, IList<string> p_lstLines)
        {
            // Long lines are cut to the page width; tabs become blanks.
            List<string> l_lstLines = new List<string>();
            foreach (string l_strLine in p_lstLines)
            {
                string l_strText = (l_strLine ?? "").Replace("\t", "    ").TrimEnd('\r');
                do
                {
                    l_lstLines.Add(l_strText.Length > _CHARS_PER_LINE_ ? l_strText.Substring(0, _CHARS_PER_LINE_) : l_strText);
                    l_strText = l_strText.Length > _CHARS_PER_LINE_ ? l_strText.Substring(_CHARS_PER_LINE_) : "";
                } while (l_strText.Length > 0);
            }
            if (l_lstLines.Count == 0)
                l_lstLines.Add("");

            int l_iPages = (l_lstLines.Count + _LINES_PER_PAGE_ - 1) / _LINES_PER_PAGE_;
            // Objects: 1 catalog, 2 page tree, 3 font, then per page its page object and its content stream.
            List<byte[]> l_lstObjects = new List<byte[]>();
            StringBuilder l_sbKids = new StringBuilder();
            for (int p = 0; p < l_iPages; p++)
                l_sbKids.Append(4 + 2 * p).Append(" 0 R ");

            l_lstObjects.Add(m_Latin1("<< /Type /Catalog /Pages 2 0 R >>"));
            l_lstObjects.Add(m_Latin1("<< /Type /Pages /Kids [" + l_sbKids.ToString().TrimEnd() + "] /Count " + l_iPages + " >>"));
            l_lstObjects.Add(m_Latin1("<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>"));

            for (int p = 0; p < l_iPages; p++)
            {
                StringBuilder l_sbContent = new StringBuilder("BT\n/F1 9 Tf\n11 TL\n40 800 Td\n");
                for (int i = p * _LINES_PER_PAGE_; i < Math.Min(l_lstLines.Count, (p + 1) * _LINES_PER_PAGE_); i++)
                    l_sbContent.Append('(').Append(m_Escape(l_lstLines[i])).Append(") Tj T*\n");
                l_sbContent.Append("ET\n");
                byte[] l_arrContent = m_Latin1(l_sbContent.ToString());

                l_lstObjects.Add(m_Latin1("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (5 + 2 * p) + " 0 R >>"));
                using (MemoryStream l_oStream = new MemoryStream())
                {
                    m_Put(l_oStream, "<< /Length " + l_arrContent.Length + " >>\nstream\n");
                    l_oStream.Write(l_arrContent, 0, l_arrContent.Length);
                    m_Put(l_oStream, "endstream");
                    l_lstObjects.Add(l_oStream.ToArray());
                }
            }

            using (FileStream l_oFile = new FileStream(p_strFile, FileMode.Create, FileAccess.Write))
            {
                m_Put(l_oFile, "%PDF-1.4\n");
                List<long> l_lstOffsets = new List<long>();
                for (int i = 0; i < l_lstObjects.Count; i++)
                {
                    l_lstOffsets.Add(l_oFile.Position);
                    m_Put(l_oFile, (i + 1) + " 0 obj\n");
                    l_oFile.Write(l_lstObjects[i], 0, l_lstObjects[i].Length);
                    m_Put(l_oFile, "\nendobj\n");
                }

                long l_lXref = l_oFile.Position;
                StringBuilder l_sbXref = new StringBuilder();
                l_sbXref.Append("xref\n0 ").Append(l_lstObjects.Count + 1).Append("\n0000000000 65535 f \n");
                foreach (long l_lOffset in l_lstOffsets)
                    l_sbXref.Append(l_lOffset.ToString("D10")).Append(" 00000 n \n");
                l_sbXref.Append("trailer\n<< /Size ").Append(l_lstObjects.Count + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(l_lXref).Append("\n%%EOF\n");
                m_Put(l_oFile, l_sbXref.ToString());
            }
        }

        /// <summary>A text line as a PDF string: \ ( ) escaped, characters outside Latin-1 replaced by '?'.</summary>
        private static string m_Escape(string p_strText)
        {
            StringBuilder l_sbText = new StringBuilder();
            foreach (char c in p_strText)
            {
                if (c == '\\' || c == '(' || c == ')')
                    l_sbText.Append('\\').Append(c);
                else if (c < ' ' || c > '\u00FF')
                    l_sbText.Append('?');
                else
                    l_sbText.Append(c);
            }
            return l_sbText.ToString();
        }

        private static byte[] m_Latin1(string p_strText)
        {
            byte[] l_arrBytes = new byte[p_strText.Length];
            for (int i = 0; i < p_strText.Length; i++)
                l_arrBytes[i] = (byte)p_strText[i];
            return l_arrBytes;
        }

        private static void m_Put(Stream p_oStream, string p_strText)
        {
            byte[] l_arrBytes = m_Latin1(p_strText);
            p_oStream.Write(l_arrBytes, 0, l_arrBytes.Length);
        }
    }
}
