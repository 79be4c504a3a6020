using System;
using System.Windows;
using System.Windows.Input;

namespace DocuFreezer.Visitors
{
    /// <summary>
    /// An editor that find and replace work on: its plain text, the selection (start and length,
    /// in characters of that text), selecting, replacing and grouping changes into one undo step.
    /// Database.RichTextBoxAdapter adapts a RichTextBox.
    /// </summary>
    public interface IEditor
    {
        string Text { get; }
        /// <summary>Start of the selection.</summary>
        int SelectionStart();
        /// <summary>Length of the selection.</summary>
        int SelectionLength();
        /// <summary>Begins a change.</summary>
        void BeginChange();
        /// <summary>Ends a change.</summary>
        void EndChange();
        /// <summary>Selects (and shows) length characters from start.</summary>
        void Select(int start, int length);
        void Replace(int start, int length, string ReplaceWith);
    }

    /// <summary>
    /// Find and replace over an editor's text (IEditor): the text to find and its
    /// replacement, case sensitivity and direction. FindReplaceMgr adds the window and the
    /// commands.
    /// </summary>
    public class EditorSearch
    {
        public string TextToFind = "";
        public string ReplacementText = "";
        public bool CaseSensitive;
        public bool SearchUp;
        public IEditor CurrentEditor;

        private StringComparison Comparison
        {
            get { return CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase; }
        }

        /// <summary>
        /// Selects the next match after the selection (before it when searching up, or when
        /// invertDirection turns the direction around), wrapping at the end. False when the text
        /// holds no match.
        /// </summary>
        public bool FindNext(bool invertDirection)
        {
            TakeDialogTexts();
            if (CurrentEditor == null || TextToFind.IsNullOrEmpty())
                return false;
            string text = CurrentEditor.Text ?? "";
            int start = CurrentEditor.SelectionStart(), length = CurrentEditor.SelectionLength();
            int found;
            if (SearchUp != invertDirection)
            {
                found = start > 0 ? text.LastIndexOf(TextToFind, start - 1, start, Comparison) : -1;
                if (found < 0)
                    found = text.LastIndexOf(TextToFind, Comparison);
            }
            else
            {
                found = text.IndexOf(TextToFind, Math.Min(start + length, text.Length), Comparison);
                if (found < 0)
                    found = text.IndexOf(TextToFind, Comparison);
            }
            if (found < 0)
                return false;
            CurrentEditor.Select(found, TextToFind.Length);
            return true;
        }

        /// <summary>Replaces the selection when it is a match, then selects the next match.</summary>
        public void Replace()
        {
            TakeDialogTexts();
            if (CurrentEditor == null || TextToFind.IsNullOrEmpty())
                return;
            int start = CurrentEditor.SelectionStart(), length = CurrentEditor.SelectionLength();
            string text = CurrentEditor.Text ?? "";
            if (length == TextToFind.Length && start + length <= text.Length &&
                string.Compare(text, start, TextToFind, 0, length, Comparison) == 0)
            {
                CurrentEditor.Replace(start, length, ReplacementText ?? "");
                CurrentEditor.Select(start, (ReplacementText ?? "").Length);
            }
            FindNext(false);
        }

        /// <summary>
        /// Replaces every match, as one change; with askBefore the user confirms first. Returns
        /// how many were replaced.
        /// </summary>
        public int ReplaceAll(bool askBefore)
        {
            TakeDialogTexts();
            if (CurrentEditor == null || TextToFind.IsNullOrEmpty() || (askBefore && !ConfirmReplaceAll()))
                return 0;
            int count = 0;
            CurrentEditor.BeginChange();
            try
            {
                string replacement = ReplacementText ?? "";
                int position = 0;
                while (true)
                {
                    int found = (CurrentEditor.Text ?? "").IndexOf(TextToFind, position, Comparison);
                    if (found < 0)
                        break;
                    CurrentEditor.Replace(found, TextToFind.Length, replacement);
                    position = found + replacement.Length;
                    count++;
                }
            }
            finally
            {
                CurrentEditor.EndChange();
            }
            return count;
        }

        /// <summary>Asks before Replace All.</summary>
        protected virtual bool ConfirmReplaceAll()
        {
            return true;
        }

        /// <summary>Takes the texts from the find window, when one is open.</summary>
        protected virtual void TakeDialogTexts()
        {
        }
    }

    /// <summary>
    /// Find and replace in an editor (the INI editor's text) with its find/replace window
    /// (FindReplace.FindReplaceDialog) and the commands that open it or find the next match.
    /// </summary>
    public class FindReplaceMgr : EditorSearch
    {
        /// <summary>Called with each window this opens (e.g. to give it the program's frame).</summary>
        public delegate void WindowSetup(Window window);

        public enum SearchScope { CurrentDocument, AllDocuments }

        public WindowSetup SetupWindow;
        public Action<FindReplace.FindReplaceDialog> BeforeInitializeComponent;

        public bool ShowSearchIn = true;
        public Window OwnerWindow;
        public double WindowLeft = double.NaN;
        public double WindowTop = double.NaN;

        private FindReplace.FindReplaceDialog dialog;

        protected override bool ConfirmReplaceAll()
        {
            return MessageBox.Show(OwnerWindow ?? (Window)dialog, string.Format("Replace all \"{0}\" with \"{1}\"?", TextToFind, ReplacementText),
                                   "Replace All", MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.OK;
        }

        /// <summary>Opens the find window.</summary>
        public void ShowAsFind()
        {
            ShowDialogWindow(false);
        }

        /// <summary>Opens the window on its replace page.</summary>
        public void ShowAsReplace()
        {
            ShowDialogWindow(true);
        }

        /// <summary>F3 finds the next match (Shift+F3 the previous one).</summary>
        public CommandBinding FindNextBinding()
        {
            var findNext = new RoutedCommand("FindNext", typeof(FindReplaceMgr));
            findNext.InputGestures.Add(new KeyGesture(Key.F3));
            findNext.InputGestures.Add(new KeyGesture(Key.F3, ModifierKeys.Shift));
            return new CommandBinding(findNext, (s, e) => FindNext(Keyboard.Modifiers == ModifierKeys.Shift));
        }

        /// <summary>Ctrl+H opens the replace page.</summary>
        public CommandBinding ReplaceBinding()
        {
            return new CommandBinding(ApplicationCommands.Replace, (s, e) => ShowAsReplace());
        }

        private void ShowDialogWindow(bool replace)
        {
            if (dialog == null || !dialog.IsLoaded)
            {
                dialog = new FindReplace.FindReplaceDialog(this) { Owner = OwnerWindow };
                SetupWindow?.Invoke(dialog);
                dialog.Closed += (s, e) => dialog = null;
            }
            if (!double.IsNaN(WindowLeft))
            {
                dialog.WindowStartupLocation = WindowStartupLocation.Manual;
                dialog.Left = WindowLeft;
                dialog.Top = WindowTop;
            }
            dialog.tabMain.SelectedItem = replace ? dialog.tabReplace : dialog.tabFind;
            dialog.txtFind.Text = dialog.txtFind2.Text = TextToFind;
            dialog.Show();
            dialog.Activate();
        }

        /// <summary>The open window's texts: its find text (of the page shown) and replacement.</summary>
        protected override void TakeDialogTexts()
        {
            if (dialog == null)
                return;
            TextToFind = dialog.tabMain.SelectedItem == dialog.tabReplace ? dialog.txtFind2.Text : dialog.txtFind.Text;
            ReplacementText = dialog.txtReplace.Text;
        }
    }
}
