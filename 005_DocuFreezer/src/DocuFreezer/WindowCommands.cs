/*
 * Defines the main window's routed commands as static properties over private static fields. The
 * static constructor creates each command with MainWindow as owner and binds its keyboard
 * shortcuts. A static constructor runs before any static member is first used, so every property
 * returns a created command unless a setter has since replaced it. EditLowLevelSettings_Command
 * goes through a Get/Set method pair rather than a field, and SwitchVisibility_Command always
 * returns whatever ShowTaskLauncher_Command currently holds. The commands hold only a name, an
 * owner and gestures; what executing them does depends on CommandBindings attached to a window.
 */
using System.Windows.Input;

namespace DocuFreezer.Expressions
{
    public class WindowCommands
    {
        /// <summary>
        /// Backing storage, first filled by the static constructor and afterwards changed only
        /// through the property setters or SetEditLowLevelSettingsCommand.
        /// </summary>
        private static RoutedCommand editIniFileCommand;
        private static RoutedCommand editLowLevelSettingsCommand;
        private static RoutedCommand viewLogCommand;
        private static RoutedCommand showTaskLauncherCommand;
        private static RoutedCommand removeSelectedCommand;
        private static RoutedCommand debugCommand;
        private static RoutedCommand pasteFilesCommand;

        public static RoutedCommand EditIniFile_Command
        {
            get => editIniFileCommand;
            // Replacing a command affects only later readers; existing bindings and gestures keep
            // the old instance, because WPF matches commands by instance.
            set { editIniFileCommand = value; }
        }

        public static RoutedCommand GetEditLowLevelSettingsCommand()
        {
            return editLowLevelSettingsCommand;
        }

        public static void SetEditLowLevelSettingsCommand(RoutedCommand value)
        {
            editLowLevelSettingsCommand = value;
        }

        /// <summary>The low-level settings editor (accessors GetEditLowLevelSettingsCommand/SetEditLowLevelSettingsCommand).</summary>
        public static RoutedCommand EditLowLevelSettings_Command
        {
            get => GetEditLowLevelSettingsCommand();
            set => SetEditLowLevelSettingsCommand(value);
        }

        /// <summary>Shows or hides the engine's window: the ShowTaskLauncher command.</summary>
        public static RoutedCommand SwitchVisibility_Command => ShowTaskLauncher_Command;

        public static RoutedCommand ViewLog_Command
        {
            get => viewLogCommand;
            set { viewLogCommand = value; }
        }
        public static RoutedCommand ShowTaskLauncher_Command
        {
            get => showTaskLauncherCommand;
            set { showTaskLauncherCommand = value; }
        }
        public static RoutedCommand RemoveSelected_Command
        {
            get => removeSelectedCommand;
            set { removeSelectedCommand = value; }
        }
        public static RoutedCommand Debug_Command
        {
            get => debugCommand;
            set { debugCommand = value; }
        }
        public static RoutedCommand PasteFiles_Command
        {
            get => pasteFilesCommand;
            set { pasteFilesCommand = value; }
        }

        /// <summary>
        /// No command here reads another, so their creation order does not matter.
        /// </summary>
        static WindowCommands()
        {
            EditIniFile_Command = new RoutedCommand("EditIniFile_Command", typeof(MainWindow));
            EditIniFile_Command.InputGestures.Add(new KeyGesture(Key.I, ModifierKeys.Alt | ModifierKeys.Control));

            ViewLog_Command = new RoutedCommand("ViewLog_Command", typeof(MainWindow));
            ViewLog_Command.InputGestures.Add(new KeyGesture(Key.L, ModifierKeys.Alt | ModifierKeys.Control));

            ShowTaskLauncher_Command = new RoutedCommand("ShowTaskLauncher_Command", typeof(MainWindow));
            ShowTaskLauncher_Command.InputGestures.Add(new KeyGesture(Key.T, ModifierKeys.Alt | ModifierKeys.Control));

            // Gets no gesture, so it runs only when a UI element or code invokes it.
            RemoveSelected_Command = new RoutedCommand("RemoveSelected_Command", typeof(MainWindow));

            Debug_Command = new RoutedCommand("Debug_Command", typeof(MainWindow));
            Debug_Command.InputGestures.Add(new KeyGesture(Key.D, ModifierKeys.Alt | ModifierKeys.Control));

            PasteFiles_Command = new RoutedCommand("PasteFiles_Command", typeof(MainWindow));
            // Both Ctrl+V and Shift+Insert map to pasting files; a gesture fires only where a
            // CommandBinding for this command is reachable from the focused element.
            PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.V, ModifierKeys.Control));
            PasteFiles_Command.InputGestures.Add(new KeyGesture(Key.Insert, ModifierKeys.Shift));

            // Assigned through the property, which calls SetEditLowLevelSettingsCommand;
            // Ctrl+Alt+S is bound next.
            EditLowLevelSettings_Command = new RoutedCommand("EditLowLevelSettings_Command", typeof(MainWindow));
            EditLowLevelSettings_Command.InputGestures.Add(new KeyGesture(Key.S, ModifierKeys.Alt | ModifierKeys.Control));
        }
    }
}
