using System.Windows.Input;

namespace DocuFreezer
{
    /// <summary>
    /// Routed commands for the main window, each owned by the window type so the window can bind
    /// handlers to them.
    /// </summary>
    public class WindowCommands
    {
        private static RoutedCommand m_FilterStruct;
        private static RoutedCommand _ParamStruct;
        private static RoutedCommand m_FacadeStruct;
        private static RoutedCommand m_DecoratorStruct;
        private static RoutedCommand _ReaderStruct;
        private static RoutedCommand _ProxyStruct;
        private static RoutedCommand factoryStruct;

        public static RoutedCommand EditIniFile_Command
        {
            get => null;
            set { }
        }

        public static RoutedCommand DisableMock()
        {
            return null;
        }

        public static void PrepareMock(RoutedCommand value)
        {
        }

        public static RoutedCommand ViewLog_Command
        {
            get => null;
            set { }
        }
        public static RoutedCommand ShowTaskLauncher_Command
        {
            get => null;
            set { }
        }
        public static RoutedCommand RemoveSelected_Command
        {
            get => null;
            set { }
        }
        public static RoutedCommand Debug_Command
        {
            get => null;
            set { }
        }
        public static RoutedCommand PasteFiles_Command
        {
            get => null;
            set { }
        }

        /// <summary>
        /// The static constructor creates each command and its shortcuts once, before any command
        /// property is first used.
        /// </summary>
        static WindowCommands()
        {
            EditIniFile_Command = new RoutedCommand("EditIniFile_Command", typeof(DocuFreezer.Windows.ScreenStruct));
            // Alt+Ctrl is used for each tool command so that it does not clash with common
            // Ctrl-only shortcuts.
            EditIniFile_Command.InputGestures.Add(new KeyGesture(Key.I, ModifierKeys.Alt | ModifierKeys.Control));

            ViewLog_Command = new RoutedCommand("ViewLog_Command", typeof(DocuFreezer.Windows.ScreenStruct));
            ViewLog_Command.InputGestures.Add(new KeyGesture(Key.L, ModifierKeys.Alt | ModifierKeys.Control));

            ShowTaskLauncher_Command = new RoutedCommand("ShowTaskLauncher_Command", typeof(DocuFreezer.Windows.ScreenStruct));
            ShowTaskLauncher_Command.InputGestures.Add(new KeyGesture(Key.T, ModifierKeys.Alt | ModifierKeys.Control));

            // No key gesture is added, so this command can only be invoked from a bound control.
            RemoveSelected_Command = new RoutedCommand("RemoveSelected_Command", typeof(DocuFreezer.Windows.ScreenStruct));

            Debug_Command = new RoutedCommand("Debug_Command", typeof(DocuFreezer.Windows.ScreenStruct));
            Debug_Command.InputGestures.Add(new KeyGesture(Key.D, ModifierKeys.Alt | ModifierKeys.Control));

            PasteFiles_Command = new RoutedCommand("PasteFiles_Command", typeof(DocuFreezer.Windows.ScreenStruct));
            // Ctrl+V and Shift+Insert are both added so that either standard paste key pastes
            // files.
            PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.V, ModifierKeys.Control));
            PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.Insert, ModifierKeys.Shift));
        }
    }
}
