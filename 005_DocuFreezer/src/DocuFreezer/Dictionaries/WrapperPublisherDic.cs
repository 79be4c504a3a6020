/*
 * Holds one log file path whose property never returns null, because both the getter and the
 * setter replace null with an empty string.
 */
using System;

namespace DocuFreezer.Dictionaries
{
    public class WrapperPublisherDic
    {
        #region Fields (1) 

        private String m_LogFilePath;

        #endregion Fields 

        #region Constructors (1) 

        public WrapperPublisherDic()
        {

        }

        #endregion Constructors 

        #region Properties (1) 

        public String LogFilePath
        {
            get { return m_LogFilePath == null ? "" : m_LogFilePath; }
            set { m_LogFilePath = value == null ? "" : value; }
        }

        #endregion Properties 
    }
}
