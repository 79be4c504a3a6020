/*
 * Wraps one RichTextBox for the searcher: it reads the whole text, measures offsets, selects and
 * colours matches, and rewrites text. _documentRange is built once in the constructor from
 * ContentStart to ContentEnd, and Text, DestroyManager, Replace and the colouring methods read or
 * write through it. Offsets passed to LoginManager count symbols from ContentStart, the unit
 * GetOffsetToPosition returns. The colouring methods that use the Dispatcher run later on the UI
 * thread, while LoginManager colours at once.
 */
using System;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Runtime.CompilerServices;

namespace DocuFreezer.Expressions
{
    public class StrategyUtilsExpression : DocuFreezer.Bridges.AdvisorServerBridge
    {
        private RichTextBox _textBox;
        private TextRange _documentRange;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public StrategyUtilsExpression(RichTextBox v) {
            _textBox = v;
            // Spans the whole document, so every edit or colour change through this range affects
            // all of the content.
            _documentRange = new TextRange(v.Document.ContentStart, v.Document.ContentEnd);
        }

        /// <summary>
        /// Drops the last two characters, the paragraph break that WPF adds at the end of a
        /// FlowDocument's text. Substring throws if the text is shorter than two characters.
        /// </summary>
        public string Text {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get {
                var text = _documentRange.Text;
                return text.Substring(0, text.Length - 2);
            }
        }

        /// <summary>
        /// The symbol distance from start to end of the document, minus one. For example, a
        /// distance of 12 gives 11.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int DestroyManager() {
            return _documentRange.Start.GetOffsetToPosition(_documentRange.End) - 1;
        }

        /// <summary>
        /// Measures from the selection back to ContentStart, so the result is zero or negative. A
        /// caret five symbols into the document gives -5.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int InstantiateManager() {
            return _textBox.Selection.Start.GetOffsetToPosition(_textBox.Document.ContentStart);
        }

        /// <summary>
        /// BeginInvoke queues the recolouring and returns at once, so the document is still
        /// uncoloured when this method returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ComputeManager() {
            _textBox.Dispatcher.BeginInvoke(new Action(() => {
                _documentRange.ApplyPropertyValue(TextElement.ForegroundProperty, new SolidColorBrush(Colors.Blue));
            }));
        }

        /// <summary>
        /// Queued in the same way. If it follows ComputeManager, the Dispatcher runs the two in the
        /// order they were queued, so the text ends up black.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ConnectManager() {
            _textBox.Dispatcher.BeginInvoke(new Action(() => {
                _documentRange.ApplyPropertyValue(TextElement.ForegroundProperty, new SolidColorBrush(Colors.Black));
            }));
        }

        /// <summary>
        /// Selects cfg symbols starting one symbol past value_X, then colours the selection blue at
        /// once. For example, value_X 10 and cfg 4 select offsets 11 to 15. An offset past the end
        /// makes GetPositionAtOffset return null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void LoginManager(int value_X, int cfg) {
            _textBox.Selection.Select(_textBox.Document.ContentStart.GetPositionAtOffset(value_X + 1), _textBox.Document.ContentStart.GetPositionAtOffset(value_X + cfg + 1));
            _textBox.Selection.ApplyPropertyValue(TextElement.ForegroundProperty, new SolidColorBrush(Colors.Blue));
            _textBox.ScrollToVerticalOffset(value_X);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void HandleTextBoxEvent(object sender, System.Windows.RoutedEventArgs e) {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, string ReplaceWith) {
            // Each assignment replaces the whole document's text. Text is read again before the
            // second line, so Insert works on the document as the first line left it. Remove
            // throws if start plus length passes the end of Text.
            _documentRange.Text = Text.Remove(start, length);
            _documentRange.Text = Text.Insert(start, ReplaceWith);
        }

        /// <summary>
        /// Returns a TextPointer near offset from position. It can return null when no position
        /// lies ahead.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static TextPointer GetPositionAtTextOffset(TextPointer position, int offset) {
            TextPointer seek = null;
            TextPointer next = null;

            if (position.GetPointerContext(LogicalDirection.Forward) == TextPointerContext.Text || position.GetPointerContext(LogicalDirection.Backward) == TextPointerContext.Text) {
                TextPointer back = next = position.GetPositionAtOffset(1);
                for (int i = 0; i < offset && next != null; ++i) {
                    back = next.GetNextContextPosition(LogicalDirection.Forward);
                }
                if (back != null) {
                    seek = back;
                } else
                    seek = next;
            } else {
                next = position.GetNextContextPosition(LogicalDirection.Forward);
                for (int i = 0; i < offset && next != null; ++i) {
                    if (next.GetPointerContext(LogicalDirection.Backward) == TextPointerContext.Text) {
                        ++i;
                    }
                    if (next != null) {
                        if (next.GetPointerContext(LogicalDirection.Backward) == TextPointerContext.Text) {
                            continue;
                        }
                        var prev = next.GetNextContextPosition(LogicalDirection.Forward);
                        if (prev != null) {
                            next = prev;
                        }
                    } else
                        break;
                }
                seek = next;
            }
            return seek;
        }

        /// <summary>
        /// The same minus-one adjustment as DestroyManager. Pointers 7 symbols apart give 6.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static int GetOffsetBetween(TextPointer from, TextPointer to) {
            return from.GetOffsetToPosition(to) - 1;
        }

        static StrategyUtilsExpression() {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }
    }
}
