#pragma warning disable CS1591,CS1573,CS0419,CS0168,CS8019,CS1570,CS1584,CS1658,CS0108,CS0114,CA1416

namespace System.Factories {
    
    
    /// <summary>
    /// It represents one log file. Class is public to allow binding of the log file list.
    /// </summary>
    public class VisitorIssuer {
        
        /// <summary>
        /// Full path of one log file. It is used both for display and for deletion.
        /// </summary>
        private string m_LogFilePath;
        
        public string LogFilePath {
            get {
                return m_LogFilePath;
            }
            set {
                m_LogFilePath = value;
            }
        }
    }
}
