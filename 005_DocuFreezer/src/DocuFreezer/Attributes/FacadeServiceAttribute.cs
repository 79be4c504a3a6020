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
    public class FacadeServiceAttribute : AppSettings
    {
        private MainWindow _ProccesorService;
        private App singletonService;

        public FacadeServiceAttribute( bool itemstop)
        {
            singletonService = Application.Current as App;
            // True keeps settings in the all-users application data folder; false keeps them in
            // the per-user folder.
            Fid = itemstop ? System.Environment.SpecialFolder.CommonApplicationData : System.Environment.SpecialFolder.ApplicationData;
            SubFolderName = FileName = "DocuFreezer";
            Setup();
        }

        /// <summary>
        /// Loads settings from INI text rather than from the file, then applies them to the main
        /// window.
        /// </summary>
        public bool Load( string from)
        {
            ClearSections();
            bool loaded = LoadFromResource( from);
            // A failed load still applies settings, with defaults, through the loaded flag.
            PrintProccesor( loaded);
            return loaded;
        }

        public override bool Load()
        {
            ClearSections();
            bool loaded = LoadFromFile( FilePath);
            PrintProccesor( loaded);
            return loaded;
        }

        internal void PrintProccesor( bool loaded)
        {
            _ProccesorService = singletonService.MainWindow as MainWindow;

            // A first-start flag in the INI makes the load count as failed, so defaults such as
            // the skip masks are filled in.
            if( GetBool( "Interface", "FirstStart", false, 0))
                loaded = false;

            _ProccesorService.converter.LoadCommunicatorSetting( this, "General", loaded);
            _ProccesorService.converter.LoadConvertSetting( this, "Convert");

            // With no folder stored, output goes to the user's Documents folder.
            _ProccesorService.OutFolder = GetString( "Convert", "OutFolder", System.Environment.GetFolderPath( System.Environment.SpecialFolder.Personal), 0);
            // With no output format stored, PDF is used.
            _ProccesorService.outFileType = Func.GetFileType( this, "Convert", "OutFormat", _ProccesorService.converter.fileInfo, 0, FileType.Pdf);
            _ProccesorService.converter.LoadOutFormatSettings( this, "OutFormat_");

            _ProccesorService.log.LoadSetting( this, "Log");

            _ProccesorService.showConvertedInfoDialog = GetBool( "Interface", "ShowConvertedInfoDialog", true, 0);
            _ProccesorService.removeConvertedItemsFromTheList = GetBool( "Interface", "RemoveConvertedItemsFromTheList", true, 0);
            _ProccesorService.restoreLastSession = GetBool( "Interface", "RestoreLastSession", false, 0);
            _ProccesorService.showRestoreLastSessionDialog= GetBool( "Interface", "ShowRestoreLastSessionDialog", true, 0);
            _ProccesorService.fileItems.UniqueContent = GetBool( "Interface", "IsUniqueContent", true, 0);
            singletonService.readerService = GetString( "Interface", "Language", "en", 0);
            _ProccesorService.downloadsFolder = GetString( "Interface", "DownloadsFolder", @"%USERPROFILE%\Downloads\%APPNAME%", 0);
            _ProccesorService.checkForUpdates = GetBool( "Interface", "CheckForUpdates", true, 0);
            _ProccesorService.overwriteCombinedFileDialogResult = (Shared.OverwriteCombinedFileDialog.SPFILEMODE) GetInt( "Interface", "OverwriteCombinedFileDialogResult", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask, 0);

            // SKIP FILES MASK
            string maskSkipFiles = "~$*.*\n*.db\ndesktop.ini";
            List<string> listMasks = GetStringList( "Interface", "SkipFilesMask", null);
            // An empty stored mask list fills the defaults only when nothing was loaded; a loaded
            // file with an empty list keeps the list empty.
            if (!listMasks.IsNullOrEmpty())
                _ProccesorService.skipFilesMask = listMasks;
            else
            {
                _ProccesorService.skipFilesMask.Clear();
                if (!loaded)
                {
                    maskSkipFiles.Split( '\n').ToList().ForEach( SetupProccesor);
                }
            }

            _ProccesorService.converter.LoadAdditionalSettings( this);
        }

        /// <summary>
        /// Returns a fresh settings object built from the current state, then reloads this object
        /// from a snapshot taken first, so this object ends as it was after saving current values.
        /// </summary>
        public FacadeServiceAttribute PopProccesor( MainWindow v = null )
        {
            MoveProccesor();
            string content = this.ToString();
            // Where the new object is stored is decided by poolService.
            FacadeServiceAttribute c = new FacadeServiceAttribute( (Application.Current as App).poolService.CalcModel()){ _ProccesorService = v };

            // save some values in new ini
            c.CopyKeyToSection( singletonService.poolService.loadedIni, "Install", "Interface", "CheckForUpdates");
            c.CopyKeyToSection( singletonService.poolService.loadedIni, "Install", "Interface", "Language");

            // Applies defaults to the target window before MoveProccesor writes them back.
            c.PrintProccesor( false);
            c.MoveProccesor();

            ClearSections();
            bool loaded = LoadFromResource( content);
            PrintProccesor( loaded);
            return c;
        }

        /// <summary>
        /// May first reset the file if it predates installation, then loads only the General
        /// section into the given task.
        /// </summary>
        public void NewProccesor(DocuFreezerConverter task)
        {
            DestroyProccesor();
            task.LoadCommunicatorSetting( this, "General", LoadFromFile( FilePath));
        }

        internal void MoveProccesor()
        {
            // The EditOper_ and PostConvert_ sections are not rebuilt from the window, so they are
            // copied here and added back after Clear.
            IniFile sectionStorage = CloneFiltered( "EditOper_");
            IniFile bd = CloneFiltered( "PostConvert_");

            // Clear wipes every other section; everything below is written again from the main
            // window's state.
            ClearSections();

            _ProccesorService.converter.SaveCommunicatorSetting( this, "General");
            _ProccesorService.converter.SaveConvertSetting( this, "Convert");

            SetString( "Convert", "OutFolder", _ProccesorService.OutFolder, 0);
            Func.SetFileType( this, "Convert", "OutFormat", _ProccesorService.converter.fileInfo, _ProccesorService.outFileType, 0);
            _ProccesorService.converter.SaveOutFormatSettings( this, "OutFormat_");

            _ProccesorService.log.SaveSetting( this, "Log");

            SetBool( "Interface", "ShowConvertedInfoDialog", _ProccesorService.showConvertedInfoDialog, 0);
            SetBool( "Interface", "RemoveConvertedItemsFromTheList", _ProccesorService.removeConvertedItemsFromTheList, 0);
            SetBool( "Interface", "RestoreLastSession", _ProccesorService.restoreLastSession, 0);
            SetBool( "Interface", "ShowRestoreLastSessionDialog", _ProccesorService.showRestoreLastSessionDialog, 0);
            SetBool( "Interface", "IsUniqueContent", _ProccesorService.fileItems.UniqueContent, 0);
            SetStringList( "Interface", "SkipFilesMask", _ProccesorService.skipFilesMask);
            SetString("Interface", "Language", singletonService.readerService, 0);
            SetString( "Interface", "DownloadsFolder", _ProccesorService.downloadsFolder, 0);
            SetBool( "Interface", "CheckForUpdates", _ProccesorService.checkForUpdates, 0);
            SetInt( "Interface", "OverwriteCombinedFileDialogResult", (int) _ProccesorService.overwriteCombinedFileDialogResult, 0);

            _ProccesorService.converter.SaveAdditionalSettings( this);

            MergeFrom( sectionStorage, true);
            MergeFrom( bd, true);
        }

        public override bool Save()
        {
            MoveProccesor();
            return SaveToFile( FilePath);
        }

        /// <summary>
        /// Resets the INI when EnableProccesor says it is missing or older than installation:
        /// defaults are applied, written back with the install-time language and update choice,
        /// then saved.
        /// </summary>
        internal void DestroyProccesor()
        {
            if( EnableProccesor())
            {
                ClearSections();
                PrintProccesor( false);
                MoveProccesor();

                // save some values in new ini
                CopyKeyToSection( singletonService.poolService.loadedIni, "Install", "Interface", "CheckForUpdates");
                CopyKeyToSection( singletonService.poolService.loadedIni, "Install", "Interface", "Language");

                SaveToFile( FilePath);
            }
        }

        /// <summary>
        /// Builds the options page items from the given INI without changing this object's stored
        /// values.
        /// </summary>
        internal PropertyItemList RunProccesor(in IniFile ini )
        {
            IniFile from = ini;
            PropertyItemList items = new PropertyItemList();

            _ProccesorService.converter.Set_Communicator_PIL( items, ref from);
            _ProccesorService.converter.Set_Convert_PIL( items, ref from);

            ListTextMultiSelectItem helpersItem = items.Find( x => x.Section == "General" && x.Name == "DisabledHelpers") as ListTextMultiSelectItem;
            if( helpersItem != null)
                helpersItem.ListDefaultSelectedText[HelperId.Word.ToString()] = HelperId.Word;

            _ProccesorService.converter.Set_ConvertOCR_PIL( items, ref from);
            _ProccesorService.converter.Set_ConvertPostProcessing_PIL( items, ref from);

            string c = T._("Output formats");

            // Default output folder is the Documents folder with environment variables expanded.
            string vOFolder = Environment.ExpandEnvironmentVariables( System.Environment.GetFolderPath( System.Environment.SpecialFolder.Personal));
            items.AddFolderPicker( c, "Convert", "OutFolder", T._("Output folder"), from.GetString( "Convert", "OutFolder", vOFolder, 0), vOFolder, null);

            var lst = new List<string>();

            foreach( FormatSaveSettings fss in _ProccesorService.converter.ofms.Values)
                lst.Add( fss.Name.ToUpperInvariant());

            // Format names are shown in upper case, so the saved value must match an upper-cased
            // FileType name.
            items.AddListBox( c, "Convert", "OutFormat", T._("Output format"), Func.GetFileType(from, "Convert", "OutFormat", _ProccesorService.converter.fileInfo, 0, FileType.Pdf).ToString().ToUpperInvariant(), FileType.Pdf.ToString().ToUpperInvariant(), lst);

            _ProccesorService.converter.Set_OutFormats_PIL( items, ref from);

            c = T._( "Files and folders");
 
            items.AddFolderPicker(c, "Interface", "DownloadsFolder", T._("Downloads folder"), from.GetString("Interface", "DownloadsFolder", @"%USERPROFILE%\Downloads\%APPNAME%", 0), @"%USERPROFILE%\Downloads\%APPNAME%", _ProccesorService.ExpandFolderMacros);
            items.AddTextEditorPicker(c, "Interface", "SkipFilesMask", T._("Exclude files by mask"), from.GetStringList("Interface", "SkipFilesMask", null), "~$*.*\n*.db\ndesktop.ini");

            c = T._("List of Files settings");
            items.AddBool(c, "Interface", "IsUniqueContent", T._("Unique content in file list"), from.GetBool("Interface", "IsUniqueContent", true, 0), true);
 
            items.AddBool( c, "Interface", "RemoveConvertedItemsFromTheList", T._( "Remove converted items from the list"), from.GetBool( "Interface", "RemoveConvertedItemsFromTheList", true, 0), true);

            _ProccesorService.converter.Set_FormatLoadingSettings_PIL( items, ref from, false);

            _ProccesorService.log.Set_PIL( ref items, ref from, T._("Log"), "Log");
 
            c = T._("Interface");

            items.AddBool(c, "Interface", "ShowConvertedInfoDialog", T._("Show dialog on job completion"), from.GetBool("Interface", "ShowConvertedInfoDialog", true, 0), true);
 
            string cFormatV = _ProccesorService.app.poolService.loadedIni.GetString( "Install", "Language", "en", 0);
            items.AddCustomDialogPicker( c, "Interface", "Language", T._("Interface language"), new LanguageSelector( ref from, cFormatV));

            // Reads the current value from this object, not from the given INI, unlike the items
            // around it.
            items.AddListBox(c, "Interface", "OverwriteCombinedFileDialogResult", T._("If combined file already exists"), GetInt("Interface", "OverwriteCombinedFileDialogResult", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask, 0), (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask,
                new List<Tuple<string, int>>() {
                    new Tuple<string, int>("Append to existing file", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.SPFM_NAME_AS_IS),
                    new Tuple<string, int>("Create new file", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.SPFM_RENAME),
                    new Tuple<string, int>("Overwrite", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.SPFM_OVERWRITE),
                    new Tuple<string, int>("Show appropriate dialog", (int) Shared.OverwriteCombinedFileDialog.SPFILEMODE.Ask)
                });

            c = T._("On program start");
            items.AddBool(c, "Interface", "CheckForUpdates", T._("Check for updates"), from.GetBool("Interface", "CheckForUpdates", true, 0), true);
            items.AddBool(c, "Interface", "RestoreLastSession", T._("Restore list of files from last session"), from.GetBool("Interface", "RestoreLastSession", false, 0), false);

            c = T._("On program exit");
            items.AddBool(c, "Interface", "ShowRestoreLastSessionDialog", T._("Show restore last session dialog"), from.GetBool("Interface", "ShowRestoreLastSessionDialog", true, 0), true);

            // do not show some UI items in this instance
            items.RemoveItem( "Convert", "Grayscale");
            items.RemoveItem( "Interface", "DownloadsFolder");

            return items;
        }

        private void SetupProccesor( string key)
        {
            _ProccesorService.skipFilesMask.Add( key);
        }

        /// <summary>
        /// True means the settings file is absent or was deleted as older than installation and
        /// should be rebuilt.
        /// </summary>
        private bool EnableProccesor()
        {
            if( !Func.FileExists( FilePath))
                return true;
            try
            {
                // delete ini file if it is older than the program installation
                DateTime timeV = DateTime.FromBinary(singletonService.poolService.loadedIni.GetLong("Install", "InstallTime", 0, 0));
                DateTime modTimeV;
                if( LongFile.TryGetLastWriteTime( FilePath, out modTimeV) && modTimeV < timeV)
                {
                    Func.DeleteFile( FilePath);
                    // The saved file list from the last session is removed together with the
                    // settings.
                    Func.DeleteFile( LongPath.Combine(FolderPath, "last.flist"));
                    return true;
                }
            }
            catch { }
            return false;
        }

    }
}
