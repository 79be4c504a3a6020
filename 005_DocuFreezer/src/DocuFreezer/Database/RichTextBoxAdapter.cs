/*
 * Wraps a WPF RichTextBox so callers can read, select and replace its text by plain-character
 * offsets, as TextBoxAdapter does for a TextBox. Offsets are counted in the plain text of the
 * document, so ReflexPointer turns each offset into a TextPointer before Select or Replace touches
 * the content. Select highlights the match in yellow and remembers that range in _SchemaService.
 * ViewPointer then clears the highlight on the next selection change and detaches itself.
 */
namespace DocuFreezer.Database {
    
    public class RichTextBoxAdapter : DocuFreezer.Visitors.IEditor {
        
        private System.Windows.Controls.RichTextBox m_ValService;
        
        private System.Windows.Documents.TextRange _SchemaService;
        
        public RichTextBoxAdapter(System.Windows.Controls.RichTextBox def) {
            m_ValService = def;
        }
        
        public string Text {
            get {
                // Reads the plain text of the whole document, from content start to content end,
                // without formatting.
                System.Windows.Documents.TextRange range = new System.Windows.Documents.TextRange(m_ValService.Document.ContentStart, m_ValService.Document.ContentEnd);
                return range.Text;
            }
        }
        
        public int SelectionStart() {
            // The offset is the plain-text length from the document start up to the caret or
            // selection start, matching the offsets that Select and Replace accept.
            return GetOffset(m_ValService.Document.ContentStart, m_ValService.Selection.Start);
        }
        
        public int SelectionLength() {
            return m_ValService.Selection.Text.Length;
        }
        
        public void BeginChange() {
            m_ValService.BeginChange();
        }
        
        public void EndChange() {
            m_ValService.EndChange();
        }
        
        public void Select(int token_start, int func_sum) {
            System.Windows.Documents.TextPointer start = m_ValService.Document.ContentStart;
            // Both ends are measured from the document start, so the end offset is token_start +
            // func_sum, not an offset relative to the start pointer.
            m_ValService.Selection.Select(ReflexPointer(start, token_start), ReflexPointer(start, token_start + func_sum));
            // Scrolls so the top of the first selected character is at the top of the view.
            m_ValService.ScrollToVerticalOffset(m_ValService.Selection.Start.GetCharacterRect(System.Windows.Documents.LogicalDirection.Forward).Top);
            m_ValService.Selection.ApplyPropertyValue(System.Windows.Documents.TextElement.BackgroundProperty, System.Windows.Media.Brushes.Yellow);
            // Keeps the highlighted range so ViewPointer can remove the yellow background later.
            _SchemaService = new System.Windows.Documents.TextRange(m_ValService.Selection.Start, m_ValService.Selection.End);
            m_ValService.SelectionChanged += ViewPointer;
        }

        private void ViewPointer(object sender, System.Windows.RoutedEventArgs e) {
            // Setting the background to null removes the highlight applied in Select.
            _SchemaService.ApplyPropertyValue(System.Windows.Documents.TextElement.BackgroundProperty, null);
            m_ValService.SelectionChanged -= ViewPointer;
        }

        public void Replace(int start, int length, string ReplaceWith) {
            System.Windows.Documents.TextPointer textPointer = m_ValService.Document.ContentStart;
            System.Windows.Documents.TextRange range = new System.Windows.Documents.TextRange(ReflexPointer(textPointer, start), ReflexPointer(textPointer, start + length));
            range.Text = ReplaceWith;
        }

        /// <summary>
        /// GetPositionAtOffset counts symbols, and element start and end tags count as symbols too.
        /// So the first pointer can cover fewer than count characters. For example, with two
        /// opening tags before the text, offset 3 covers one character. The loop then steps one
        /// symbol at a time until three characters lie between source and pointer.
        /// </summary>
        private static System.Windows.Documents.TextPointer ReflexPointer(System.Windows.Documents.TextPointer source, int count) {
            System.Windows.Documents.TextPointer pointer = source.GetPositionAtOffset(count);
            while (new System.Windows.Documents.TextRange(source, pointer).Text.Length < count)
            {
                // Stops at the end of the content if the requested number of characters is never
                // reached.
                if (pointer.GetPositionAtOffset(1, System.Windows.Documents.LogicalDirection.Forward) == null)
                    break;
                pointer = pointer.GetPositionAtOffset(1, System.Windows.Documents.LogicalDirection.Forward);
            }
            return pointer;
        }

        private static int GetOffset(System.Windows.Documents.TextPointer start, System.Windows.Documents.TextPointer stop) {
            System.Windows.Documents.TextRange range = new System.Windows.Documents.TextRange(start, stop);
            return range.Text.Length;
        }
    }
}
