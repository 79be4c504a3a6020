/*
 * Keeps the program's INI settings and the main window in step. Load (from the settings file or
 * from INI text) clears the sections, reads them, then ApplyToMainWindow pushes each value onto
 * the main window, its converter and its log. Save goes the other way: CollectFromMainWindow
 * rebuilds the sections from the window state, keeping the EditOper_ and PostConvert_ sections.
 * ResetIfOutdated uses IsMissingOrOutdated to replace a settings file that is missing or older
 * than the install time with defaults. BuildPropertyItems turns an INI into the items of a
 * settings editor. The shared mainWindow field is set from app.MainWindow by ApplyToMainWindow, so
 * CollectFromMainWindow and BuildPropertyItems need it to have run first on the instance.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Documents;
using DocuFreezer.Expressions;
using DocuFreezer.Mocks;
using DocuFreezer.Properties;
using DocuFreezer.Shared;
using TaskProcessor;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Environment = System.Environment;
using System.Linq;
using System.Collections.Generic;

namespace DocuFreezer.Attributes
{
    public class DocuFreezerSettings : AppSettings
    {
        private MainWindow mainWindow;
        private App app;

        /// <summary>
        /// allUsers puts the file under common application data, otherwise under the user's
        /// application data. The sub-folder and the file name are both "DocuFreezer".
        /// </summary>
        public DocuFreezerSettings( bool allUsers)
        {
            app = Application.Current as App;
            Fid = allUsers ? System.Environment.SpecialFolder.CommonApplicationData : System.Environment.SpecialFolder.ApplicationData;
            SubFolderName = FileName = "DocuFreezer";
            Setup();
        }

        /// <summary>
        /// Same as Load(), but reads INI text rather than the settings file. The result tells
        /// whether the text was loaded; when it is false the window gets default values.
        /// </summary>
        public bool Load( string iniText)
        {
            ClearSections();
            bool loaded = LoadFromResource( iniText);
            ApplyToMainWindow( loaded);
            return loaded;
        }

        public override bool Load()
        {
            ClearSections();
            bool loaded = LoadFromFile( FilePath);
            ApplyToMainWindow( loaded);
            return loaded;
        }

        internal void ApplyToMainWindow( bool loaded)
        {
            mainWindow = app.MainWindow as MainWindow;

            // A FirstStart flag set in the INI makes the steps below treat the settings as not
            // loaded, so defaults such as the skip masks are filled in.
            if( GetBool( "Interface", "FirstStart", false, 0))
                loaded = false;

            // The converter is told whether settings were loaded, so it can choose its own
            // defaults for General.
            mainWindow.converter.LoadCommunicatorSetting( this, "General", loaded);
            mainWindow.converter.LoadConvertSetting( this, "Convert");

            // Defaults to the user's Documents folder when the key is absent.
            mainWindow.OutFolder = GetString( "Convert", "OutFolder", System.Environment.GetFolderPath( System.Environment.SpecialFolder.Personal), 0);
            mainWindow.outFileType = Func.GetFileType( this, "Convert", "OutFormat", mainWindow.converter.fileInfo, 0, FileType.Pdf);
            mainWindow.converter.LoadOutFormatSettings( this, "OutFormat_");

            mainWindow.log.LoadSetting( this, "Log");

            mainWindow.showConvertedInfoDialog = GetBool( "Interface", "ShowConvertedInfoDialog", true, 0);
            mainWindow.removeConvertedItemsFromTheList = GetBool( "Interface", "RemoveConvertedItemsFromTheList", true, 0);
            mainWindow.restoreLastSession = GetBool( "Interface", "RestoreLastSession", false, 0);
            mainWindow.showRestoreLastSessionDialog= GetBool( "Interface", "ShowRestoreLastSessionDialog", true, 0);
            // Decides whether the file list refuses duplicates
            // (ObservableUniqueCollection.UniqueContent).
            mainWindow.fileItems.UniqueContent = GetBool( "Interface", "IsUniqueContent", true, 0);
            app.language = GetString( "Interface", "Language", "en", 0);
            mainWindow.downloadsFolder = GetString( "Interface", "DownloadsFolder", @"%USERPROFILE%\Downloads\%APPNAME%", 0);
            mainWindow.checkForUpdates = GetBool( "Interface", "CheckForUpdates", true, 0);
            mainWindow.overwriteCombinedFileDialogResult = (Shared.OverwriteCombinedFileDialog.SPFILEMODE) GetInt( "Interface", "OverwriteCombinedFileDialogResult", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask, 0);

            // SKIP FILES MASK
            string maskSkipFiles = "~$*.*\n*.db\ndesktop.ini";
            // When the key holds masks, the window takes this list object itself.
            List<string> listMasks = GetStringList( "Interface", "SkipFilesMask", null);
            if (!listMasks.IsNullOrEmpty())
                mainWindow.skipFilesMask = listMasks;
            else
            {
                // With no masks stored, the defaults are added only when nothing was loaded. A
                // loaded file whose mask list is empty therefore leaves the window with no masks.
                // A fresh start gets the three defaults "~$*.*", "*.db" and "desktop.ini".
                mainWindow.skipFilesMask.Clear();
                if (!loaded)
                {
                    maskSkipFiles.Split( '\n').ToList().ForEach( AddSkipFilesMask);
                }
            }

            mainWindow.converter.LoadAdditionalSettings( this);
        }

        /// <summary>
        /// Returns a new settings object holding default values, and leaves this object and the
        /// window as they were. First the current state is captured as INI text. The defaults are
        /// then applied to the window and collected into the new object. Finally this object and
        /// the window are restored from the captured text. The window briefly shows the defaults in
        /// between.
        /// </summary>
        public DocuFreezerSettings CreateDefaults( MainWindow window = null )
        {
            CollectFromMainWindow();
            string content = this.ToString();
            // Where the new object is stored is decided by installation.
            DocuFreezerSettings defaults = new DocuFreezerSettings( (Application.Current as App).installation.SettingsForAllUsers()){ mainWindow = window };

            // save some values in new ini
            defaults.CopyKeyToSection( app.installation.loadedIni, "Install", "Interface", "CheckForUpdates");
            defaults.CopyKeyToSection( app.installation.loadedIni, "Install", "Interface", "Language");

            // Applies defaults to the target window before CollectFromMainWindow writes them back.
            defaults.ApplyToMainWindow( false);
            // Collect clears the sections of defaults before writing, so the two install values
            // copied above are replaced by what the window now holds.
            defaults.CollectFromMainWindow();

            // Puts this object and the window back to the state captured before the defaults were
            // applied.
            ClearSections();
            bool loaded = LoadFromResource( content);
            ApplyToMainWindow( loaded);
            return defaults;
        }

        /// <summary>
        /// The reset runs first, so a settings file older than the installation is never read. Only
        /// the communicator part of General goes to the converter. LoadFromFile's result is passed
        /// on as the loaded flag.
        /// </summary>
        public void LoadGeneralSettings(DocuFreezerConverter converter)
        {
            ResetIfOutdated();
            converter.LoadCommunicatorSetting( this, "General", LoadFromFile( FilePath));
        }

        /// <summary>
        /// ClearSections drops every section, and the steps below never write the EditOper_ and
        /// PostConvert_ sections. These are therefore cloned first and merged back at the end;
        /// without that they would be lost on every save.
        /// </summary>
        internal void CollectFromMainWindow()
        {
            IniFile sectionStorage = CloneFiltered( "EditOper_");
            IniFile postConvertSections = CloneFiltered( "PostConvert_");

            ClearSections();

            mainWindow.converter.SaveCommunicatorSetting( this, "General");
            mainWindow.converter.SaveConvertSetting( this, "Convert");

            SetString( "Convert", "OutFolder", mainWindow.OutFolder, 0);
            Func.SetFileType( this, "Convert", "OutFormat", mainWindow.converter.fileInfo, mainWindow.outFileType, 0);
            mainWindow.converter.SaveOutFormatSettings( this, "OutFormat_");

            mainWindow.log.SaveSetting( this, "Log");

            SetBool( "Interface", "ShowConvertedInfoDialog", mainWindow.showConvertedInfoDialog, 0);
            SetBool( "Interface", "RemoveConvertedItemsFromTheList", mainWindow.removeConvertedItemsFromTheList, 0);
            SetBool( "Interface", "RestoreLastSession", mainWindow.restoreLastSession, 0);
            SetBool( "Interface", "ShowRestoreLastSessionDialog", mainWindow.showRestoreLastSessionDialog, 0);
            SetBool( "Interface", "IsUniqueContent", mainWindow.fileItems.UniqueContent, 0);
            // Written as a list, which ApplyToMainWindow reads back with GetStringList.
            SetStringList( "Interface", "SkipFilesMask", mainWindow.skipFilesMask);
            SetString("Interface", "Language", app.language, 0);
            SetString( "Interface", "DownloadsFolder", mainWindow.downloadsFolder, 0);
            SetBool( "Interface", "CheckForUpdates", mainWindow.checkForUpdates, 0);
            SetInt( "Interface", "OverwriteCombinedFileDialogResult", (int) mainWindow.overwriteCombinedFileDialogResult, 0);

            mainWindow.converter.SaveAdditionalSettings( this);

            MergeFrom( sectionStorage, true);
            MergeFrom( postConvertSections, true);
        }

        /// <summary>
        /// The file is written from the window's current state, not from the values last loaded.
        /// </summary>
        public override bool Save()
        {
            CollectFromMainWindow();
            return SaveToFile( FilePath);
        }

        /// <summary>
        /// Resets the INI when IsMissingOrOutdated says it is missing or older than installation:
        /// defaults are applied, written back with the install-time language and update choice,
        /// then saved.
        /// </summary>
        internal void ResetIfOutdated()
        {
            // The order matters. Applying with loaded=false on empty sections gives the window
            // every default. Collect then writes those defaults back. The install-time
            // CheckForUpdates and Language are copied after Collect, because Collect clears the
            // sections and would otherwise overwrite them.
            if( IsMissingOrOutdated())
            {
                ClearSections();
                ApplyToMainWindow( false);
                CollectFromMainWindow();

                // save some values in new ini
                CopyKeyToSection( app.installation.loadedIni, "Install", "Interface", "CheckForUpdates");
                CopyKeyToSection( app.installation.loadedIni, "Install", "Interface", "Language");

                // The result of the save is ignored; the in-memory sections keep the reset values
                // either way.
                SaveToFile( FilePath);
            }
        }

        /// <summary>
        /// Values shown come from the given INI. The `in` parameter cannot be passed by ref, so a
        /// local reference is taken for the converter methods' ref parameters.
        /// </summary>
        internal PropertyItemList BuildPropertyItems(in IniFile ini )
        {
            IniFile from = ini;
            PropertyItemList items = new PropertyItemList();

            mainWindow.converter.Set_Communicator_PIL( items, ref from);
            mainWindow.converter.Set_Convert_PIL( items, ref from);

            // The editor's default selection for disabled helpers gets the Word helper, keyed by
            // its name.
            ListTextMultiSelectItem helpersItem = items.Find( x => x.Section == "General" && x.Name == "DisabledHelpers") as ListTextMultiSelectItem;
            if( helpersItem != null)
                helpersItem.ListDefaultSelectedText[HelperId.Word.ToString()] = HelperId.Word;

            mainWindow.converter.Set_ConvertOCR_PIL( items, ref from);
            mainWindow.converter.Set_ConvertPostProcessing_PIL( items, ref from);

            string category = T._("Output formats");

            // Expanded here so the folder shown as the default is a plain path.
            string defaultOutFolder = Environment.ExpandEnvironmentVariables( System.Environment.GetFolderPath( System.Environment.SpecialFolder.Personal));
            items.AddFolderPicker( category, "Convert", "OutFolder", T._("Output folder"), from.GetString( "Convert", "OutFolder", defaultOutFolder, 0), defaultOutFolder, null);

            var formatNames = new List<string>();

            // Names are upper-cased so they match the current value below. For example,
            // FileType.Pdf becomes "PDF" in both places.
            foreach( FormatSaveSettings fss in mainWindow.converter.ofms.Values)
                formatNames.Add( fss.Name.ToUpperInvariant());

            items.AddListBox( category, "Convert", "OutFormat", T._("Output format"), Func.GetFileType(from, "Convert", "OutFormat", mainWindow.converter.fileInfo, 0, FileType.Pdf).ToString().ToUpperInvariant(), FileType.Pdf.ToString().ToUpperInvariant(), formatNames);

            mainWindow.converter.Set_OutFormats_PIL( items, ref from);

            category = T._( "Files and folders");
 
            items.AddFolderPicker(category, "Interface", "DownloadsFolder", T._("Downloads folder"), from.GetString("Interface", "DownloadsFolder", @"%USERPROFILE%\Downloads\%APPNAME%", 0), @"%USERPROFILE%\Downloads\%APPNAME%", mainWindow.ExpandFolderMacros);
            items.AddTextEditorPicker(category, "Interface", "SkipFilesMask", T._("Exclude files by mask"), from.GetStringList("Interface", "SkipFilesMask", null), "~$*.*\n*.db\ndesktop.ini");

            category = T._("List of Files settings");
            items.AddBool(category, "Interface", "IsUniqueContent", T._("Unique content in file list"), from.GetBool("Interface", "IsUniqueContent", true, 0), true);
 
            items.AddBool( category, "Interface", "RemoveConvertedItemsFromTheList", T._( "Remove converted items from the list"), from.GetBool( "Interface", "RemoveConvertedItemsFromTheList", true, 0), true);

            mainWindow.converter.Set_FormatLoadingSettings_PIL( items, ref from, false);

            mainWindow.log.Set_PIL( ref items, ref from, T._("Log"), "Log");
 
            category = T._("Interface");

            items.AddBool(category, "Interface", "ShowConvertedInfoDialog", T._("Show dialog on job completion"), from.GetBool("Interface", "ShowConvertedInfoDialog", true, 0), true);
 
            // The language picker is given the language chosen at install time, read from the
            // install INI rather than from the edited settings.
            string installLanguage = mainWindow.app.installation.loadedIni.GetString( "Install", "Language", "en", 0);
            items.AddCustomDialogPicker( category, "Interface", "Language", T._("Interface language"), new LanguageSelector( ref from, installLanguage));

            items.AddListBox(category, "Interface", "OverwriteCombinedFileDialogResult", T._("If combined file already exists"), GetInt("Interface", "OverwriteCombinedFileDialogResult", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask, 0), (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask,
                new List<Tuple<string, int>>() {
                    new Tuple<string, int>("Append to existing file", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.SPFM_NAME_AS_IS),
                    new Tuple<string, int>("Create new file", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.SPFM_RENAME),
                    new Tuple<string, int>("Overwrite", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.SPFM_OVERWRITE),
                    new Tuple<string, int>("Show appropriate dialog", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask)
                });

            category = T._("On program start");
            items.AddBool(category, "Interface", "CheckForUpdates", T._("Check for updates"), from.GetBool("Interface", "CheckForUpdates", true, 0), true);
            items.AddBool(category, "Interface", "RestoreLastSession", T._("Restore list of files from last session"), from.GetBool("Interface", "RestoreLastSession", false, 0), false);

            category = T._("On program exit");
            items.AddBool(category, "Interface", "ShowRestoreLastSessionDialog", T._("Show restore last session dialog"), from.GetBool("Interface", "ShowRestoreLastSessionDialog", true, 0), true);

            // do not show some UI items in this instance
            items.RemoveItem( "Convert", "Grayscale");
            items.RemoveItem( "Interface", "DownloadsFolder");

            return items;
        }

        private void AddSkipFilesMask( string mask)
        {
            mainWindow.skipFilesMask.Add( mask);
        }

        /// <summary>
        /// True when the settings file is absent, or when it was last written before the install
        /// time. In the second case the file and "last.flist" in the same folder are deleted first.
        /// An install INI without InstallTime gives FromBinary(0), the earliest DateTime, so no
        /// existing file counts as older. Any exception leaves the file in place and returns false.
        /// </summary>
        private bool IsMissingOrOutdated()
        {
            if( !Func.FileExists( FilePath))
                return true;
            try
            {
                // delete ini file if it is older than the program installation
                DateTime installTime = DateTime.FromBinary(app.installation.loadedIni.GetLong("Install", "InstallTime", 0, 0));
                DateTime modTime;
                if( LongFile.TryGetLastWriteTime( FilePath, out modTime) && modTime < installTime)
                {
                    Func.DeleteFile( FilePath);
                    Func.DeleteFile( LongPath.Combine(FolderPath, "last.flist"));
                    return true;
                }
            }
            catch { }
            return false;
        }

    }
}
