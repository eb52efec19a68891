// Stand-in for Microsoft ADO (COM, ADODB): Stream, text mode: LoadFromFile then ReadText by line or whole.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace ADODB
{
    [ProgId("ADODB.Stream")]
    public class Stream
    {
        #region Members
        private string m_strText = "";
        private int m_iPosition;
        private int m_iState;
        #endregion

        #region Properties
        public string Charset { get; set; } = "Unicode";

        public LineSeparatorEnum LineSeparator { get; set; } = LineSeparatorEnum.adCRLF;

        public bool EOS
        {
            get { return m_iPosition >= m_strText.Length; }
        }

        public int State
        {
            get { return m_iState; }
        }
        #endregion

        #region Open / Close
        public void Open()
        {
            m_strText = "";
            m_iPosition = 0;
            m_iState = (int)ObjectStateEnum.adStateOpen;
        }

        public void Close()
        {
            m_strText = "";
            m_iPosition = 0;
            m_iState = (int)ObjectStateEnum.adStateClosed;
        }

        public void LoadFromFile(string FileName)
        {
            m_strText = File.ReadAllText(FileName, Encoding.GetEncoding(Charset));
            m_iPosition = 0;
        }
        #endregion

        #region ReadText
        // NumChars: -1 reads the rest, -2 reads one line (without its separator), else that many characters.
        public string ReadText(int NumChars = -1)
        {
            string l_strRead;
            if (NumChars == -2)
            {
                int l_iEnd = m_strText.IndexOf("\r\n", m_iPosition, StringComparison.Ordinal);
                if (l_iEnd < 0)
                {
                    l_strRead = m_strText.Substring(m_iPosition);
                    m_iPosition = m_strText.Length;
                }
                else
                {
                    l_strRead = m_strText.Substring(m_iPosition, l_iEnd - m_iPosition);
                    m_iPosition = l_iEnd + 2;
                }
            }
            else
            {
                int l_iCount = NumChars < 0 ? m_strText.Length - m_iPosition : Math.Min(NumChars, m_strText.Length - m_iPosition);
                l_strRead = m_strText.Substring(m_iPosition, l_iCount);
                m_iPosition += l_iCount;
            }
            return l_strRead;
        }
        #endregion
    }
}
