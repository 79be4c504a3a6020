/*
 * Backs a settings dialog that edits a copy of the application's INI settings across four tabs and
 * hands the result back to the main window. On load it collects the main window's state into
 * appSettings, clones it into workingSet and builds defaults, then fills only the selected tab. On
 * each tab switch, the tab being left is written into workingSet and the newly selected tab is
 * rebuilt from it. The Common tab maps INI keys to format panels, multipage choices, TIFF
 * colorspace and compression pairs, OCR languages and a page range, while the other tabs go
 * through property grids. Edit operations live in sections named EditOper_<n>_<ProcId>, which are
 * renumbered whenever one is added or moved. OK saves the current tab, passes workingSet's INI
 * text to the main window and saves the application settings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using DocuFreezer.Expressions;
using DocuFreezer.Mocks;
using DocuFreezer.Properties;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using MessageBox = Utils.Controls.RichMsgBox;

namespace DocuFreezer.Annotations
{
    /// <summary>
    /// Interaction logic for SettingsDialog.xaml
    /// </summary>
    public partial class SettingsDialog : INotifyPropertyChanged
    {
        /// <summary>
        /// Taken from Application.Current.MainWindow in the constructor; it supplies appSettings,
        /// the converter and the service calls, so the dialog depends on that window being a
        /// MainWindow.
        /// </summary>
        private MainWindow mainWindow;
        /// <summary>
        /// Both this and workingSet are assigned in Window_Loaded, so they are null until the
        /// window has loaded; every handler that reads them relies on that order.
        /// </summary>
        private IniFile defaults;
        private IniFile workingSet;
        /// <summary>
        /// Backing field of SelectedDocumentType; LoadCommonTab sets it to an out-of-range value to
        /// force the setter to refresh the panels.
        /// </summary>
        private FileType selectedFormat;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The handler is copied to a local before the null check, so a subscriber removed between
        /// the check and the call cannot cause a null invocation.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler propertyChanged = PropertyChanged;

            if (propertyChanged != null)
            {
                propertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Bound string form of selectedFormat, converted with FileType2String and
        /// String2DocumentType; assigning a different type raises the change notification and then
        /// swaps the visible format panel, while assigning the same type does nothing.
        /// </summary>
        public string SelectedDocumentType
        {
            get { return selectedFormat.FileType2String(); }
            set
            {
                FileType selectedDocumentType = value.String2DocumentType();
                if (selectedFormat != selectedDocumentType)
                {
                    selectedFormat = selectedDocumentType;
                    OnPropertyChanged("SelectedDocumentType");
                    ShowFormatPanel();
                }
            }
        }

        /// <summary>
        /// Keyed by enum name, with the OCRLanguage value as object; filled once in the constructor
        /// with the nine offered languages and used as ItemsSource of both OCR combos.
        /// </summary>
        private readonly Dictionary<string, object> ocrLanguages = new Dictionary<string, object>();

        /// <summary>
        /// The same instance is the SelectedItems of both the PDF and the text OCR combo, so both
        /// read and write one language set.
        /// </summary>
        private readonly Dictionary<string, object> selectedOcrLanguages = new Dictionary<string, object>();
        #region User Interface
        /// <summary>
        /// Restores size and last tab from user settings; workingSet does not exist yet, so no tab
        /// content is filled until Window_Loaded.
        /// </summary>
        public SettingsDialog()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            Title = string.Format(T._("{0} Settings"), "DocuFreezer");
            Width = Settings.Default.SettingsDialogWidth;
            Height = Settings.Default.SettingsDialogHeight;
            // A stored index past the last tab opens the last tab, and a negative one opens the
            // first.
            Tab_cnt.SelectedIndex = Settings.Default.SettingsDialogTabIndex.Clamp<int>(0, Tab_cnt.Items.Count - 1);

            mainWindow = Application.Current.MainWindow as MainWindow;

            #region Initializing comboboxes

            // Each of the seven per-format panels has its own document type combo, and each one is
            // prepared here.
            DocXSelectedDocumentType_cbx.Setup();
            JpgSelectedDocumentType_cbx.Setup();
            PdfSelectedDocumentType_cbx.Setup();
            PngSelectedDocumentType_cbx.Setup();
            TifSelectedDocumentType_cbx.Setup();
            TextSelectedDocumentType_cbx.Setup();
            XpsSelectedDocumentType_cbx.Setup();

            #endregion

            // Only these languages are offered; the array order is the order in which they are
            // added to the dictionary.
            OCRLanguage[] languages = new[]
                                          {
                                              OCRLanguage.ChineseSimplified, OCRLanguage.Japanese, OCRLanguage.English, OCRLanguage.French,
                                              OCRLanguage.German, OCRLanguage.Italian, OCRLanguage.Portuguese, OCRLanguage.Spanish,
                                              OCRLanguage.Turkish
                                          };
            foreach (OCRLanguage ocrLanguage in languages)
            {
                ocrLanguages.Add(
                    Enum.GetName(typeof(OCRLanguage), ocrLanguage), ocrLanguage);
            }
            PdfOCRLanguage_cbx.ItemsSource = TextOCRLanguage_cbx.ItemsSource = ocrLanguages;
            PdfOCRLanguage_cbx.SelectedItems = TextOCRLanguage_cbx.SelectedItems = selectedOcrLanguages;
        
        }

        /// <summary>
        /// The tab switch handler is subscribed only after the first tab has been loaded from
        /// workingSet, because that handler saves the tab being left into workingSet.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // The main window's current state is collected into appSettings before cloning, so
                // the dialog starts from what the main window holds now.
                mainWindow.appSettings.CollectFromMainWindow();
                // workingSet is the working set every tab edits; defaults holds the
                // defaults that Reset to default loads from.
                workingSet = mainWindow.appSettings.CloneFiltered();
                defaults = mainWindow.appSettings.CreateDefaults(mainWindow);
                LoadSelectedTab();
                Tab_cnt.SelectionChanged += Tab_cnt_SelectionChanged;
            }
            catch (Exception exc)
            {
                // Any failure while copying or loading is shown with the full exception text, and
                // setting DialogResult to false ends the modal dialog.
                MessageBox.Show(string.Format("Settings dialog failed\n{0}", exc),
                                "Alert", RichMsgBox.ButtonKind.OK, MessageBoxImage.Error, null);
                DialogResult = false;
            }
        }

        /// <summary>
        /// Size and tab index are kept for the next opening, however the dialog closes; an index of
        /// -1, meaning no tab is selected, is not stored, so the previous value stays.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            Settings.Default.SettingsDialogWidth = Width;
            Settings.Default.SettingsDialogHeight = Height;
            if (Tab_cnt.SelectedIndex != -1)
            {
                Settings.Default.SettingsDialogTabIndex = Tab_cnt.SelectedIndex;
            }
        }

        /// <summary>
        /// Only the visible tab needs saving here, because each earlier tab switch already wrote
        /// the tab being left into workingSet.
        /// </summary>
        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            if (!mainWindow.activation.RevertSystem())
            {
                mainWindow._Params = true;
                mainWindow.StopService();
            }

            SaveTab(Tab_cnt.SelectedIndex);
            // workingSet is handed to the main window as its INI text, not as the object itself.
            mainWindow.LoadSettingsFrom(workingSet.ToString());
            mainWindow.appSettings.Save();
            mainWindow.DisableService();
            mainWindow.ResetItemsToWaiting();
            mainWindow.converter.refreshExecutorSettings = true;
            DialogResult = true;
            Close();
        }

        // ReSharper disable PossibleNullReferenceException
        private void ShowFormatPanel()
        {
            #region Hiding all panels
            // All eight panels, including AnotherFormat_grd, are hidden first so that exactly one
            // is visible after the switch; any FileType other than the seven listed shows
            // AnotherFormat_grd.
            Grid jpg = Jpg_grd;
            Grid pdf = Pdf_grd;
            Grid png = Png_grd;
            Grid tiff = Tif_grd;
            Grid text = Txt_grd;
            Grid xps = Xps_grd;
            Grid docX = DocX_grd;
            AnotherFormat_grd.Visibility = Visibility.Hidden;
            docX.Visibility = Visibility.Hidden;
            xps.Visibility = Visibility.Hidden;
            text.Visibility = Visibility.Hidden;
            tiff.Visibility = Visibility.Hidden;
            png.Visibility = Visibility.Hidden;
            pdf.Visibility = Visibility.Hidden;
            jpg.Visibility = Visibility.Hidden;
            #endregion

            switch (selectedFormat)
            {
                case FileType.Pdf:
                    pdf.Visibility = Visibility.Visible;
                    break;
                case FileType.Jpeg:
                    jpg.Visibility = Visibility.Visible;
                    break;
                case FileType.Png:
                    png.Visibility = Visibility.Visible;
                    break;
                case FileType.Tiff:
                    tiff.Visibility = Visibility.Visible;
                    break;
                case FileType.DocX:
                    docX.Visibility = Visibility.Visible;
                    break;
                case FileType.Text:
                    text.Visibility = Visibility.Visible;
                    break;
                case FileType.Xps:
                    xps.Visibility = Visibility.Visible;
                    break;
                default:
                    AnotherFormat_grd.Visibility = Visibility.Visible;
                    break;
            }
        }

        /// <summary>
        /// Maps a stored MultipageType and InsertTo to the combo's string values split, append,
        /// prepend or asis; any type other than Split or Append, including AsIs, selects asis.
        /// </summary>
        private void SelectMultipageItem(ComboBox comboBox, MultipageType multipageType, int insertTo)
        {
            switch (multipageType)
            {
                case MultipageType.Split:
                    comboBox.SelectedValue = "split";
                    break;
                case MultipageType.Append:
                    // A stored InsertTo of -1 shows as append and any other value as prepend,
                    // which ReadMultipageItem then writes back as 0. Example: MultipageType Append
                    // with InsertTo 5 opens as prepend and is saved with InsertTo 0.
                    comboBox.SelectedValue = insertTo == -1 ? "append" : "prepend";
                    break;
                default:
                    comboBox.SelectedValue = "asis";
                    break;
            }
        }

        /// <summary>
        /// Inverse of SelectMultipageItem. Append and prepend are both stored as MultipageType.Append
        /// and differ only in InsertTo (-1 for append, 0 for prepend). No selection reads as asis.
        /// </summary>
        private void ReadMultipageItem(ComboBox comboBox, out MultipageType multipageType, out int insertTo)
        {
            // InsertTo starts at -1, so every choice except prepend writes -1.
            insertTo = -1;
            switch (comboBox.GetStringBySelectedTag("asis"))
            {
                case "asis":
                    multipageType = MultipageType.AsIs;
                    break;
                case "split":
                    multipageType = MultipageType.Split;
                    break;
                case "append":
                    multipageType = MultipageType.Append;
                    break;
                case "prepend":
                    multipageType = MultipageType.Append;
                    insertTo = 0;
                    break;
                // Any unexpected tag string also reads as AsIs.
                default:
                    multipageType = MultipageType.AsIs;
                    break;
            }
        }

        /// <summary>
        /// Reads the mode from workingSet, not from any control, so an edit made on another tab
        /// counts only after that tab has been saved into workingSet; a missing key reads as 0.
        /// </summary>
        private bool OverwritesOrSkipsExistingFiles()
        {
            ExistingFileMode existingState = (ExistingFileMode)workingSet.GetInt("Convert", "ExistingFileActions", 0);
            return (existingState == ExistingFileMode.Overwrite || existingState == ExistingFileMode.Skip);
        }

        /// <summary>
        /// Handles both multipage combos; any sender that is not PdfMultipage_cbx is treated as the
        /// TIFF one.
        /// </summary>
        private void Multipage_cbx_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox listInfo = (ComboBox)sender;
            if (listInfo != null && listInfo.SelectedValue != null)
            {
                // Only the append and prepend choices, in either multipage box, are weighed
                // against the Overwrite/Skip mode.
                if (OverwritesOrSkipsExistingFiles() && (PdfMultipage_cbx.GetStringBySelectedTag("?") == "append" || PdfMultipage_cbx.GetStringBySelectedTag("?") == "prepend" ||
                                          TiffMultipage_cbx.GetStringBySelectedTag("?") == "append" || TiffMultipage_cbx.GetStringBySelectedTag("?") == "prepend"))
                {
                    if (MessageBox.Result.OK !=
                        MessageBox.Show(
                            T._(
                                "Merging files feature will not work if \"Overwrite\"/\"Skip\" option is selected. Please click OK to unselect \"Overwrite\"/\"Skip\" or Cancel to return \"Multipage\" feature to the previous value."),
                            T._("Confirm"), MessageBox.ButtonKind.OKCancel, MessageBoxImage.Warning, null))
                    {
                        // On Cancel, e.RemovedItems[0] is the item this change deselected, and it
                        // is put back before the combine-file box is touched.
                        listInfo.SelectedItem = e.RemovedItems[0];
                        return;
                    }
                    // On OK the mode is written as 0 directly into workingSet, so the Advanced tab
                    // shows the change the next time it is loaded from workingSet.
                    workingSet.SetInt("Convert", "ExistingFileActions", 0);
                }
                if (listInfo == PdfMultipage_cbx)
                {
                    // The combine-file box is enabled only for items after the first two in the
                    // combo's list.
                    PdfCombineFile_edt.IsEnabled = listInfo.SelectedIndex > 1;
                }
                else
                {
                    TiffCombineFile_edt.IsEnabled = listInfo.SelectedIndex > 1;
                }
            }
        }

        /// <summary>
        /// Keeps the TIFF colorspace and compression from forming a pair this code rejects:
        /// compression values 2, 3 and 4 are kept only with BW1, and 7 only with other pixel types.
        /// </summary>
        private void TiffColorspaceOrCompression_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox listInfo = (ComboBox)sender;
            if (listInfo == null)
            {
                return;
            }

            // A colorspace combo with no selection, or with an untagged item, counts as RGB8 here.
            PixelType selectedPixelType = GetSelectedPixelType(TiffColorspace_cbx, PixelType.RGB8);
            int compression = TiffCompression_cbx.GetIntBySelectedTag();

            // Whichever combo the user changed wins. Example: choosing RGB8 while compression is 3
            // sets compression to 8, whereas choosing compression 3 while RGB8 is selected
            // switches the colorspace to BW1.
            if (listInfo == TiffColorspace_cbx)
            {
                if ((selectedPixelType == PixelType.BW1 && compression == 7) ||
                    (selectedPixelType != PixelType.BW1 && (compression == 2 || compression == 3 || compression == 4)))
                {
                    // If this handler also runs for the other combo's change, it finds a
                    // consistent pair on that run and changes nothing. Example: RGB8 with 8 and
                    // BW1 with 8 both pass.
                    TiffCompression_cbx.SelectedValue = 8;
                }
            }
            else
            {
                if (selectedPixelType != PixelType.BW1 && (compression == 2 || compression == 3 || compression == 4))
                {
                    TiffColorspace_cbx.SelectedValue = PixelType.BW1;
                }
                else if (selectedPixelType == PixelType.BW1 && compression == 7)
                {
                    TiffColorspace_cbx.SelectedValue = PixelType.RGB8;
                }
            }
        }

        /// <summary>
        /// Fills in whichever part of the combine file name is missing and returns true when it
        /// changed the name. directoryName holds the name without its extension. Example: an empty
        /// box with ext pdf becomes Combined.pdf.
        /// </summary>
        private bool FixCombineFileName(ref string fileName, string ext)
        {
            bool valid = true;

            if (fileName.IsNullOrEmpty())
            {
                fileName = "Combined." + ext;
                valid = false;
            }
            string directoryName = LongPath.GetFileNameWithoutExtension(fileName);
            if (directoryName.IsNullOrEmpty())
            {
                directoryName = "Combined";
                valid = false;
            }

            string extension = LongPath.GetExtension(fileName);
            if (extension.IsNullOrEmpty())
            {
                extension = "." + ext;
                valid = false;
            }
            // A name with no missing part is returned unchanged.
            if (!valid)
            {
                fileName = directoryName + extension;
            }
            return !valid;
        }

        /// <summary>
        /// Reads the PixelType from the Tag of the selected ComboBoxItem. Each of these cases
        /// returns fallback: no selection, a tag that is not a PixelType, or a selected item that
        /// is not a ComboBoxItem, whose failed cast is caught.
        /// </summary>
        private PixelType GetSelectedPixelType(ComboBox comboBox, PixelType fallback)
        {
            try
            {
                ComboBoxItem item = (ComboBoxItem)comboBox.SelectedItem;
                if (item != null && item.Tag is PixelType)
                {
                    return (PixelType)item.Tag;
                }
            }
            catch
            {
            }
            return fallback;
        }

        /// <summary>
        /// Rebuilds every Common tab control from workingSet, using the fallback passed to each
        /// getter when a key is missing.
        /// </summary>
        private void LoadCommonTab()
        {
            Grid jpg = Jpg_grd;
            Grid pdf = Pdf_grd;
            Grid png = Png_grd;
            Grid tiff = Tif_grd;
            Grid text = Txt_grd;
            Grid xps = Xps_grd;
            Grid docX = DocX_grd;
            AnotherFormat_grd.Visibility = Visibility.Hidden;
            docX.Visibility = Visibility.Hidden;
            xps.Visibility = Visibility.Hidden;
            text.Visibility = Visibility.Hidden;
            tiff.Visibility = Visibility.Hidden;
            png.Visibility = Visibility.Hidden;
            pdf.Visibility = Visibility.Hidden;
            jpg.Visibility = Visibility.Hidden;
            // Setting an impossible type first makes the setter see a change even when the stored
            // format equals the current one, so ShowFormatPanel always runs and shows a panel
            // again after all of them were hidden above.
            selectedFormat = (FileType)(-1);
            // OutFormat is resolved with the converter's fileInfo and falls back to PDF.
            SelectedDocumentType =
                workingSet.GetFileType(
                    "Convert", "OutFormat", mainWindow.converter.fileInfo, 0, FileType.Pdf).FileType2String();

            #region Jpeg
            string section = "OutFormat_Jpeg";
            JpegColorspace_cbx.SelectedValue = (PixelType)workingSet.GetUInt(section, "PixelType", (uint)PixelType.ARGB8);
            JpegQuality_spn.Value = workingSet.GetInt(section, "Quality", 85);
            #endregion

            #region PdfA
            section = "OutFormat_Pdf";
            SelectMultipageItem(PdfMultipage_cbx, (MultipageType)workingSet.GetInt(section, "MultipageType", (int)MultipageType.AsIs),
                      workingSet.GetInt(section, "InsertTo", -1));
            PdfCombineFile_edt.Text = workingSet.GetString(section, "CombineFile", "Combined.pdf");
            MakePdfA_cbx.IsChecked = workingSet.GetBool(section, "PdfA", false);
            PdfOcr_cbx.IsChecked = workingSet.GetBool(section, "Ocr", false);
            #endregion

            #region PNG
            section = "OutFormat_Png";
            PngColorspace_cbx.SelectedValue = (PixelType)workingSet.GetUInt(section, "PixelType", (uint)PixelType.RGB8);
            #endregion

            #region Text
            section = "OutFormat_Text";
            TextOcr_cbx.IsChecked = workingSet.GetBool(section, "Ocr", false);
            #endregion

            #region TIFF
            section = "OutFormat_Tiff";
            TiffColorspace_cbx.SelectedValue = (PixelType)workingSet.GetUInt(section, "PixelType", (uint)PixelType.RGB8);
            TiffCompression_cbx.SelectedValue = workingSet.GetInt(section, "Compression", -1);
            SelectMultipageItem(TiffMultipage_cbx, (MultipageType)workingSet.GetInt(section, "MultipageType", (int)MultipageType.AsIs),
                      workingSet.GetInt(section, "InsertTo", -1));
            TiffCombineFile_edt.Text = workingSet.GetString(section, "CombineFile", "Combined.tif");
            #endregion

            List<int> languageIds = workingSet.GetIntList("Convert", "OcrLanguages");
            List<OCRLanguage> list = languageIds == null ? null : languageIds.Cast<OCRLanguage>().ToList();
            // selectedOcrLanguages is the SelectedItems of both OCR combos, so it is refilled in place
            // and both are refreshed; PDF and text share one language choice.
            selectedOcrLanguages.Clear();
            if (list != null)
            {
                // SpanishOld is dropped on load because SaveCommonTab adds it whenever English is
                // chosen, and it is not one of the offered languages. A missing key gives null and
                // skips this loop.
                foreach (OCRLanguage language in from language in list
                                                 where language != OCRLanguage.SpanishOld
                                                 select language)
                {
                    selectedOcrLanguages.Add(
                        Enum.GetName(typeof(OCRLanguage), language), language);
                }
            }
            // An empty result, whether the key was missing or held only SpanishOld, falls back to
            // ChineseSimplified, so at least one language is selected after loading.
            if (selectedOcrLanguages.IsNullOrEmpty())
            {
                selectedOcrLanguages.Add(Enum.GetName(typeof(OCRLanguage), OCRLanguage.ChineseSimplified), OCRLanguage.ChineseSimplified);
            }

            // Refresh is needed because the dictionary was changed in place, and a Dictionary
            // raises no change notification.
            PdfOCRLanguage_cbx.Refresh();
            TextOCRLanguage_cbx.Refresh();

            #region General

            // PageRange holds either 'all' or a user range. Example: '1-3' checks PageRange_rbt
            // and fills the box with 1-3, while 'all' checks AllPages_rbt and leaves the box
            // empty.
            string pageRange = workingSet.GetString("General", "PageRange", "all");
            AllPages_rbt.IsChecked = (pageRange == "all");
            PageRange_rbt.IsChecked = AllPages_rbt.IsChecked == false;
            PageRange_edt.Text = (pageRange == "all") ? String.Empty : pageRange;

            #endregion

            // An empty property name tells WPF bindings that all properties changed, so every
            // binding on this object reads its value again.
            OnPropertyChanged("");
        }

        /// <summary>
        /// Writes every Common tab control back into ini, following LoadCommonTab section by
        /// section; each key of the tab is written, not only the changed ones.
        /// </summary>
        private void SaveCommonTab(IniFile ini)
        {
            ini.SetFileType("Convert", "OutFormat", mainWindow.converter.fileInfo, selectedFormat, 0);

            #region Jpeg
            string section = "OutFormat_Jpeg";
            ini.SetUInt(section, "PixelType", (uint)GetSelectedPixelType(JpegColorspace_cbx, PixelType.ARGB8));
            ini.SetInt(section, "Quality", (int)JpegQuality_spn.Value);
            #endregion

            #region PdfA

            section = "OutFormat_Pdf";
            MultipageType multipageTypePdf;
            int insertToPdf;
            ReadMultipageItem(PdfMultipage_cbx, out multipageTypePdf, out insertToPdf);
            ini.SetInt(section, "MultipageType", (int)multipageTypePdf);
            ini.SetInt(section, "InsertTo", insertToPdf);
            string combileFilePdf = PdfCombineFile_edt.Text;
            // The fixed name is what gets stored, so an empty box saves as Combined.pdf, and as
            // Combined.tif in the TIFF section below.
            FixCombineFileName(ref combileFilePdf, "pdf");
            ini.SetString(section, "CombineFile", combileFilePdf);
            ini.SetBool(section, "PdfA", MakePdfA_cbx.IsChecked ?? false);
            ini.SetBool(section, "Ocr", PdfOcr_cbx.IsChecked ?? false);
            #endregion

            #region PNG
            section = "OutFormat_Png";
            ini.SetUInt(section, "PixelType", (uint)GetSelectedPixelType(PngColorspace_cbx, PixelType.ARGB8));
            #endregion

            #region Text
            section = "OutFormat_Text";
            ini.SetBool(section, "Ocr", TextOcr_cbx.IsChecked ?? false);
            #endregion

            #region TIFF

            section = "OutFormat_Tiff";
            ini.SetUInt(section, "PixelType", (uint)GetSelectedPixelType(TiffColorspace_cbx, PixelType.RGB8));
            ini.SetInt(section, "Compression", TiffCompression_cbx.GetIntBySelectedTag());
            MultipageType multipageTypeTiff;
            int insertToTiff;
            ReadMultipageItem(TiffMultipage_cbx, out multipageTypeTiff, out insertToTiff);
            ini.SetInt(section, "MultipageType", (int)multipageTypeTiff);
            ini.SetInt(section, "InsertTo", insertToTiff);
            string combileFileTiff = TiffCombineFile_edt.Text;
            FixCombineFileName(ref combileFileTiff, "tif");
            ini.SetString(section, "CombineFile", combileFileTiff);

            #endregion

            #region OCR


            List<OCRLanguage> languages = new List<OCRLanguage>();
            foreach (OCRLanguage item in selectedOcrLanguages.Values)
            {
                languages.Add(item);
            }

            // When English is selected, SpanishOld is written with it; ChineseSimplified is added
            // only when English is absent and nothing is selected.
            if (languages.Contains(OCRLanguage.English))
            {
                languages.Add(OCRLanguage.SpanishOld);
            }

            else if (languages.IsNullOrEmpty())
            {
                languages.Add(OCRLanguage.ChineseSimplified);
            }

            // The old key is removed before the new list is written, so SetIntList starts from no
            // existing key.
            ini.RemoveKey("Convert", "OcrLanguages");
            ini.SetIntList("Convert", "OcrLanguages", languages.Cast<int>().ToList());
            #endregion

            #region General

            // An unset radio button counts as all pages, and a blank or whitespace-only range also
            // saves as 'all'. Example: ' 2-5 ' saves as '2-5'.
            if (AllPages_rbt.IsChecked ?? true)
            {
                ini.SetString("General", "PageRange", "all");
            }
            else
            {
                ini.SetString("General", "PageRange",
                                PageRange_edt.Text.Trim().IsEmpty() ? "all" : PageRange_edt.Text.Trim());
            }

            #endregion
        }

        private PropertyItemList BuildAdvancedItems(in IniFile from)
        {
            return mainWindow.appSettings.BuildPropertyItems(from);
        }

        /// <summary>
        /// Only the visible tab is built from workingSet, and the other tabs stay as they are until
        /// selected; an index outside 0 to 3 loads nothing.
        /// </summary>
        private void LoadSelectedTab()
        {
            switch (Tab_cnt.SelectedIndex)
            {
                case 0:
                    LoadCommonTab();
                    break;
                case 1:
                    // T.Enabled is switched off only while the Advanced items are built and is
                    // switched back on afterwards.
                    T.Enabled = false;
                    Advanced_pg.FromList(BuildAdvancedItems(in workingSet));
                    T.Enabled = true;
                    break;
                case 2:
                    FileExtensionAliases_pg.FromList(BuildFileExtensionAliasItems(in workingSet));
                    break;
                case 3:
                    EditOper_pg.FromList(BuildEditOperItems(in workingSet));
                    break;
            }
        }

        /// <summary>
        /// The index must be that of the tab whose controls are read; an index outside 0 to 3, such
        /// as -1 when no tab is selected, writes nothing.
        /// </summary>
        private void SaveTab(int tabIndex)
        {
            switch (tabIndex)
            {
                case 0:
                    SaveCommonTab(workingSet);
                    break;
                case 1:
                    Advanced_pg.ToIni(workingSet);
                    break;
                case 2:
                    FileExtensionAliases_pg.ToIni(workingSet);
                    break;
                case 3:
                    EditOper_pg.ToIni(workingSet);
                    break;
            }
        }
        #endregion

        #region Control Editions

        // Tab switch
        private void Tab_cnt_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Into TabItem Controls
            if ((e.Source is TabControl) && e.RemovedItems.Count > 0)
            {
                // SelectionChanged from combos inside the tabs bubbles up here, hence the
                // TabControl source check. The left tab's index comes from its name, because
                // SelectedIndex already points at the new tab. It is saved before the new tab
                // loads, so both use the same workingSet.
                TabItem leftTab = e.RemovedItems[0] as TabItem;
                if (leftTab != null)
                {
                    SaveTab(GetTabIndex(leftTab));
                    LoadSelectedTab();
                }
            }
        }

        /// <summary>
        /// Replaces workingSet with a copy of defaults, so repeated resets start from the same
        /// values and edits never reach defaults. Only the visible tab reloads now; the others pick
        /// up the defaults when next selected.
        /// </summary>
        private void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Result.Yes ==
                MessageBox.Show(T._("All settings will be set to default.\nClick \"Yes\" to proceed."), T._("Warning"),
                                MessageBox.ButtonKind.YesNo, MessageBoxImage.Warning, null))
            {
                workingSet = defaults.CloneFiltered();
                LoadSelectedTab();
            }
        }

        // Help
        private void Help_btn_Click(object sender, RoutedEventArgs e)
        {
            // The help address comes from the App by the key "help" and is opened with
            // Process.Start.
            Process.Start((Application.Current as App).GetHelpLink("help"));
        }

        /// <summary>
        /// The indexes must match the cases in LoadSelectedTab and SaveTab and the tab
        /// order in the XAML; an unknown name maps to the Common tab.
        /// </summary>
        private int GetTabIndex(TabItem tab)
        {
            switch (tab.Name)
            {
                case "Common_tab":
                    return 0;
                case "Advanced_tab":
                    return 1;
                case "FileExtensionAliases_tab":
                    return 2;
                case "EditOper_tab":
                    return 3;
                default:
                    return 0;
            }
        }

        /// <summary>
        /// Lists one editor row per known extension, sorted, under the key
        /// General/AddExt_&lt;ext&gt;. Rows with a stored alias list also get the default aliases
        /// from Communicator as their default text; rows without one get neither.
        /// </summary>
        internal static PropertyItemList BuildFileExtensionAliasItems(in IniFile from)
        {
            PropertyItemList itemList = new PropertyItemList();
            Dictionary<string, List<string>> extensionAliases = new Dictionary<string, List<string>>();

            #region read dupl extension names
            // The first 7 characters, the AddExt_ prefix, are cut off and the rest is lowercased.
            // Example: AddExt_PDF with aliases becomes entry 'pdf'. Keys that are only the prefix,
            // or that have no aliases, are skipped.
            var names = from.GetKeyNames("General", "AddExt_");
            if (!names.IsNullOrEmpty())
            {
                foreach (string name in names)
                {
                    List<string> aliases = from.GetStringList("General", name);
                    if (!aliases.IsNullOrEmpty() && name.Length > 7)
                    { // Remove 'AddExt_'
                        extensionAliases[name.Substring(7).ToLowerInvariant()] = aliases;
                    }
                }
            }
            #endregion

            Dictionary<string, List<string>> fileExtensionAliases = Communicator.GetDefault_FileExtensionAliases();
            #region enum default extensions
            // Stored aliases for an extension that EnumAllExtensions does not return are not
            // listed.
            foreach (string fileExtension in Utils.FilesInfo.EnumAllExtensions().OrderBy(x => x))
            {
                string caption = fileExtension.ToUpperInvariant();
                if (!extensionAliases.ContainsKey(fileExtension))
                {
                    itemList.AddTextEditorPicker("File extension aliases", "General", "AddExt_" + fileExtension, caption, null, "");
                    continue;
                }

                string defaultText = string.Empty;
                // A linear search of the default map; an extension with no default entry keeps
                // empty default text.
                foreach (KeyValuePair<string, List<string>> pair in fileExtensionAliases)
                {
                    if (fileExtension == pair.Key)
                    {
                        List<string> defaults = pair.Value;
                        defaultText = PropertyItemList.List2QuotedText(ref defaults);
                        break;
                    }
                }
                itemList.AddTextEditorPicker("File extension aliases", "General", "AddExt_" + fileExtension, caption,
                                             extensionAliases[fileExtension], defaultText);
            }
            #endregion
            return itemList;
        }

        #region itemlist

        private void AddNew_btn_Click(object sender, RoutedEventArgs e)
        {
            Button buttonTag = sender as Button;
            if (buttonTag != null)
            {
                // The menu is placed below the button that owns it and then opened, so a left
                // click shows the button's choices.
                buttonTag.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                buttonTag.ContextMenu.PlacementTarget = buttonTag;
                buttonTag.ContextMenu.IsOpen = true;
            }
        }

        /// <summary>
        /// Removes each section returned for the EditOper_ filter, one at a time, through
        /// RemoveWorkingSetSection.
        /// </summary>
        private void RemoveEditOperSections()
        {
            List<string> editOperItemsList = workingSet.GetSectionNames("EditOper_");
            if (editOperItemsList != null)
            {
                editOperItemsList.ForEach(RemoveWorkingSetSection);
            }
        }

        #region Add
        /// <summary>
        /// Rebuilds the edit operation sections before adding a new one. Existing sections are
        /// dropped, the grid writes its rows back, they are renumbered 1 to n in sorted order, and
        /// the new operation takes n+1. Example: EditOper_1_PageRotate and
        /// EditOper_2_AddTextWatermark give the new one EditOper_3_&lt;ProcId&gt;.
        /// </summary>
        private void AddEditOper(ProcId procId)
        {
            // Clearing first and letting the grid write back makes the grid's rows, including
            // unsaved edits, the source of the sections that remain.
            RemoveEditOperSections();

            EditOper_pg.ToIni(workingSet);

            int num = 1;
            List<string> editOperItemsList = workingSet.GetSectionNames("EditOper_");
            if (editOperItemsList != null)
            {
                editOperItemsList.Sort();
                for (int i = 0; i < editOperItemsList.Count; i++)
                {
                    // The text after the second underscore is the operation name. Example:
                    // EditOper_12_PageRotate yields PageRotate, which is renamed with its new
                    // position.
                    string sectionName = editOperItemsList[i].Substring(editOperItemsList[i].IndexOfNth("_", 2) + 1);
                    workingSet.RenameSection(editOperItemsList[i],
                                                "EditOper_" + (i + 1) + "_" + sectionName);
                }
                // With no sections at all, num stays 1.
                num = editOperItemsList.Count + 1;
            }

            // Each case writes a new default object of that kind into the new section; a ProcId
            // not listed writes nothing, but the grid is still rebuilt below.
            switch (procId)
            {
                case ProcId.PageAutoRotate:
                    Tp_AutoRotatePages autoRotatePages = new Tp_AutoRotatePages();
                    autoRotatePages.Set(workingSet,
                         "EditOper_" + num + "_" + ProcId.PageAutoRotate, "");
                    break;
                case ProcId.AddTextWatermark:
                    Tp_TextWatermark textWatermark = new Tp_TextWatermark();
                    textWatermark.forPrinting = false;
                    textWatermark.Set(workingSet,
                        "EditOper_" + num + "_" + ProcId.AddTextWatermark, "");
                    break;
                case ProcId.AddImageWatermark:
                    Tp_ImageWatermark imageWatermark = new Tp_ImageWatermark();
                    imageWatermark.Set(workingSet,
                        "EditOper_" + num + "_" + ProcId.AddImageWatermark, "");
                    break;
                case ProcId.PageRotate:
                    Tp_RotatePages rotatePages = new Tp_RotatePages();
                    rotatePages.Set(workingSet,
                        "EditOper_" + num + "_" + ProcId.PageRotate, "");
                    break;
            }
            // The grid is rebuilt from workingSet and its last row, the new operation, is
            // selected.
            EditOper_pg.FromList(BuildEditOperItems(in workingSet));
            EditOper_pg.SelectLastRow();
        }

        private void AddTextWatermark_Click(object sender, RoutedEventArgs e)
        {
            AddEditOper(ProcId.AddTextWatermark);
        }

        private void AddImageWatermark_Click(object sender, RoutedEventArgs e)
        {
            AddEditOper(ProcId.AddImageWatermark);
        }

        private void AddAutoRotatePages_Click(object sender, RoutedEventArgs e)
        {
            AddEditOper(ProcId.PageAutoRotate);
        }

        private void AddRotatePages_Click(object sender, RoutedEventArgs e)
        {
            AddEditOper(ProcId.PageRotate);
        } 
        #endregion

        /// <summary>
        /// The section is removed from workingSet only when the grid reports the row deleted; the
        /// remaining sections keep their numbers until the next add or move renumbers them.
        /// </summary>
        private void DeleteOper_btn_Click(object sender, RoutedEventArgs e)
        {
            ItemBase itemTag;
            if (EditOper_pg.TryDeleteSelectedRow(out itemTag))
            {
                workingSet.RemoveSection(itemTag.Section);
            }
        }

        /// <summary>
        /// Moves the selected row one place up in the grid's list, reloads the grid, reselects the
        /// row and renumbers, so section names follow the new order; the top row stays where it is.
        /// </summary>
        private void MoveUp_Click(object sender, RoutedEventArgs e)
        {
            ItemBase itemTag;
            List<ItemBase> list;
            if (EditOper_pg.TryGetSelectedRow(out itemTag, out list))
            {
                int index = list.IndexOf(itemTag);
                if (index > 0)
                {
                    list.Remove(itemTag);
                    list.Insert(index - 1, itemTag);
                    EditOper_pg.FromList(list);
                    EditOper_pg.SelectRow(itemTag);
                    RenumberEditOpers(list);
                }
            }
        }

        /// <summary>
        /// Works the same way downwards; a row that is missing from the list (index -1) or already
        /// last stays where it is.
        /// </summary>
        private void MoveDown_Click(object sender, RoutedEventArgs e)
        {
            ItemBase itemTag;
            List<ItemBase> list;
            if (EditOper_pg.TryGetSelectedRow(out itemTag, out list))
            {
                int index = list.IndexOf(itemTag);
                if (index != -1 && index < list.Count - 1)
                {
                    list.Remove(itemTag);
                    list.Insert(index + 1, itemTag);
                    EditOper_pg.FromList(list);
                    EditOper_pg.SelectRow(itemTag);
                    RenumberEditOpers(list);
                }
            }
        }

        /// <summary>
        /// Wipes the old sections, renames each item's section to
        /// EditOper_&lt;position&gt;_&lt;name&gt;, then lets the grid write them back. The wipe
        /// comes first so that sections with the old numbers do not survive beside the new ones.
        /// Example: moving PageRotate from 2 to 1 turns EditOper_2_PageRotate into
        /// EditOper_1_PageRotate.
        /// </summary>
        private void RenumberEditOpers(List<ItemBase> items)
        {
            RemoveEditOperSections();
            for (int i = 0; i < items.Count; i++)
            {
                string name = items[i].Section.Substring(items[i].Section.IndexOfNth("_", 2) + 1);
                items[i].Section = "EditOper_" + (i + 1) + "_" + name;
            }
            EditOper_pg.ToIni(workingSet);
        }

        /// <summary>
        /// Builds one grid row per EditOper_ section in sorted order and picks the editor by the
        /// name after the second underscore; unknown names, and sections that throw while being
        /// read, are skipped without a message.
        /// </summary>
        internal static PropertyItemList BuildEditOperItems(in IniFile from)
        {
            PropertyItemList items = new PropertyItemList();

            var sections = from.GetSectionNames("EditOper_");
            if (sections == null)
            {
                return items;
            }
            sections.Sort();
            foreach (string current in sections)
            {
                try
                {
                    string processName = current.Substring(current.IndexOfNth("_", 2) + 1);
                    switch (processName)
                    {
                        case "AddImageWatermark":
                            Tp_ImageWatermark imageWatermark =
                                Tp_ImageWatermark.FromIni(from, current, "");
                            items.AddImageWatermarkPicker("", current, "", T._("Image watermark"),
                                                          imageWatermark);
                            break;
                        case "AddTextWatermark":
                            Tp_TextWatermark textWatermark =
                                Tp_TextWatermark.FromIni(from, current, "");
                            items.AddTextWatermarkPicker("", current, "", T._("Text watermark"),
                                                         textWatermark, null);
                            break;
                        case "PageAutoRotate":
                            items.AddCustomDialogPicker("", current, "", T._("Auto rotate pages"),
                                                        new AutoRotatePages_CustomDialogData
                                                        (in from, current));
                            break;
                        case "PageRotate":
                            items.AddCustomDialogPicker("", current, "", T._("Rotate pages"),
                                                        new RotatePages_CustomDialogData(in from, current));
                            break;
                    }
                }
                catch
                {
                }
            }
            return items;
        }
        #endregion

        #region DIRECT METHODES

        /// <summary>
        /// Used as a method group for List.ForEach in RemoveEditOperSections.
        /// </summary>
        private void RemoveWorkingSetSection(string section)
        {
            workingSet.RemoveSection(section);
        }

        #endregion
        #endregion
    }
}
