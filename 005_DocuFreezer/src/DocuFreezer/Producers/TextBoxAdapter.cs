/*
 * Exposes a plain WPF TextBox through IEditor. Offsets pass straight through, because the
 * TextBox's own indices already count plain characters.
 */
namespace DocuFreezer.Producers {
    
    public class TextBoxAdapter : DocuFreezer.Visitors.IEditor {
        
        private System.Windows.Controls.TextBox m_AlgoService;
        
        public TextBoxAdapter(System.Windows.Controls.TextBox textBox) {
            m_AlgoService = textBox;
        }
        
        public string Text {
            get {
                return m_AlgoService.Text;
            }
        }
        
        public int SelectionStart() {
            return m_AlgoService.SelectionStart;
        }
        
        public int SelectionLength() {
            return m_AlgoService.SelectionLength;
        }
        
        public void BeginChange() {
            m_AlgoService.BeginChange();
        }
        
        public void EndChange() {
            m_AlgoService.EndChange();
        }
        
        public void Select(int start, int length) {
            m_AlgoService.Select(start, length);
        }
        
        public void Replace(int start, int length, string ReplaceWith) {
            // Rebuilds the whole string around the replaced span. For "abcdef" with start 2,
            // length 3 and "X", the result is "ab" + "X" + "f", which gives "abXf". Substring
            // throws ArgumentOutOfRangeException if start + length exceeds the text length.
            m_AlgoService.Text = m_AlgoService.Text.Substring(0, start) + ReplaceWith + m_AlgoService.Text.Substring(start + length);
        }
    }
}
