/*
 * Turns an ini job description into one print request: the Query section holds the job-wide
 * settings, and sections F_0 to F_n-1 hold the files. It builds per-file list items, each with its
 * own settings and text macros, and calls tlc.tpImpl.PrintFiles. On success it clears the ini and
 * refills it with a Result section, which becomes the result string. PrintFileList and
 * PrintFileListAsCollage share this flow but differ in the request type, the handling of
 * additional pages and the script hook. The helper log is cleared before each print call and
 * merged into the log afterwards.
 */
using CaldaZa;
using Utils;
using System;
using System.Collections.Generic;
using System.IO;

namespace TaskLauncher
{
  // Used buy PrintListToTPHelper.exe
  internal class PrintListWrapper
  {
    /// <summary>
    /// Copied from the singleton when the wrapper is built; tlc is set by its field initializer,
    /// which runs before the constructor body reads tlc.log.
    /// </summary>
    private TPLog log;
    private TLCore tlc = TLCore.Instance;

    internal PrintListWrapper() { log = tlc.log; }

    /// <summary>
    /// Returns an RC code; result is set only on RC.Ok. errorDetails is only extended here, on an
    /// exception, so the console error line shows whatever the caller passed in.
    /// </summary>
    internal RC PrintFileList(IniFile ini, ref string result, ref string errorDetails)
    {
      // Used only for the elapsed-time line that is logged on success.
      var startTime = DateTime.Now;

      // A value of 0, or a missing key, returns RC.BadFileList before any settings are read.
      var listItems = ini.GetInt("Query", "FileListItems", 0);
      if (listItems == 0)
        return RC.BadFileList;

      // Returns from inside the try, such as InvalidPrinterName, Cancel or an exception, skip the
      // ForceRefreshUI call at the end.
      var rc = RC.Error;
      try
      {
        // "PrintFileList_DataExchange" is exchanging data between launcher and TaskProc_client.dll
        var printListParams = new CaldaZa.ITaskProc.PrintList_DataExchange
        {
          CommonPrintSettings = PrintWrapper.GetPrintSettingsFromIni(ini),
          helperID = CaldaZa.ITaskProc.EHelperID.PatagamesPdfiumList,
          bPrintExtraEmptyEvenPageInDuplex = ini.GetBool("Query", "PrintExtraEmptyEvenPageInDuplex", true),
          bStartNewPrintSession = ini.GetBool("Query", "StartPrintSession", false),
          itemsList = new List<CaldaZa.ITaskProc.CListItemData>()
        };
        // The printer name comes from the Query-level settings, so one printer serves every item
        // in the list.
        if (printListParams.CommonPrintSettings.sPrinterName.IsNullOrEmpty())
          return RC.InvalidPrinterName;

        // When the name is empty, sPrintJobName is left unset; otherwise invalid file-name
        // characters are replaced with '_'.
        var sDefaultPrintJobName = ini.GetString("Query", "PrintJobName");
        if (!sDefaultPrintJobName.IsNullOrEmpty())
          printListParams.sPrintJobName = sDefaultPrintJobName.ReplaceInvalidFileNameChars('_');

        // For example, FileListItems=3 reads F_0, F_1 and F_2. One section without Path aborts the
        // whole call with RC.InvalidDataExchangePtr, and nothing is printed.
        for (var i = 0; i < listItems; ++i)
        {
          var isec = "F_" + i;
          var sFilePath = ini.GetString(isec, "Path");
          if (sFilePath != null)
          {
            // nSrcListItemIndex turns the 1-based ListItemNo into a 0-based index: ListItemNo=5
            // gives 4, and a missing key gives -1-1 = -2.
            var listItem = new CaldaZa.ITaskProc.CListItemData(null)
            {
              sFilePath = sFilePath,
              fileMacros = new Dictionary<string, string>(),
              PrintSettings = AddItemPrintSettingsFromIni(ini, isec),
              nSrcListItemIndex = ini.GetInt(isec, "ListItemNo", -1) - 1
            };

            // Drop TrayIdForPages and ColorModeForPages if isAddPage
            var isAddPage = ini.GetBool(isec, "ThisIsAdditionalPage", false);
            // An additional page is forced to one page per sheet (1 horizontal by 1 vertical) and
            // gets no per-page tray or colour maps.
            if (isAddPage)
            {
              listItem.PrintSettings.PagesCollage.nHorPagesOnTheSheet = 1;
              listItem.PrintSettings.PagesCollage.nVerPagesOnTheSheet = 1;
            }
            else
            {
              // The Query-level maps are read again for each item, so every regular item gets the
              // same maps. TrayIDForPages is replaced as a whole, but the colour entries are
              // merged key by key into the existing ColorModeForPages.
              var tyaysActiveTrays = ini.ReadDictionary("Query", "TrayIdForPages", null);
              if (!tyaysActiveTrays.IsNullOrEmpty()) listItem.PrintSettings.TrayIDForPages = tyaysActiveTrays;

              var dict = ini.ReadDictionary("Query", "ColorModeForPages", null);
              if (!dict.IsNullOrEmpty())
                foreach (var pair in dict)
                  listItem.PrintSettings.ColorModeForPages[pair.Key] = (CaldaZa.ITaskProc.EPrinterColorMode)pair.Value;
            }

            // because of settings on tyaesPostSucceed
            if (ini.GetBool("Query", "PrintServicePageOnFrontSide", false) && isAddPage)
              listItem.bStartPrintingOnFrontSide = true;

            // Always set, with "" as the default, because the result loop below indexes
            // fileMacros["SrcFileName"] for every item, and a missing key would throw.
            listItem.fileMacros["SrcFileName"] = ini.GetString(isec, "SrcFilename", "");

            // Unlike SrcFileName, this macro is added only when the key is present.
            var sSrcFilepath = ini.GetString(isec, "SrcFilepath");
            if (sSrcFilepath != null)
              listItem.fileMacros["SrcFilepath"] = sSrcFilepath;

            //Macros text printing related. 
            //Also see MacrosWrapper.cs, TextMacro.cs, TaskProc.cs
            listItem.fileMacros["CustomText"] = ini.GetString(isec, "CustomText", "");

            // Each numbered custom text becomes its own macro; an index of 2 gives the key
            // "CustomText_2".
            var dictCustomTexts = MacrosWrapper.CustomTextsFromIni(ini, isec);
            if (dictCustomTexts != null)
            {
              foreach (var customTextIndex in dictCustomTexts.Keys)
                listItem.fileMacros["CustomText_" + customTextIndex] = dictCustomTexts[customTextIndex];
            }

            // Counts are stored as strings. ListItemNo keeps its raw 1-based value here, unlike
            // nSrcListItemIndex.
            listItem.fileMacros["Copies"] = ini.GetInt(isec, "OriginalCopies", 1).ToString();
            listItem.fileMacros["Copy"] = ini.GetInt(isec, "Copy", 1).ToString();
            listItem.fileMacros["ListItemNo"] = ini.GetInt(isec, "ListItemNo", -1).ToString();
            listItem.fileMacros["SetNo"] = ini.GetInt(isec, "SetNo", 1).ToString();
            listItem.fileMacros["SetNumber"] = ini.GetInt(isec, "SetNumber", 1).ToString();

            // The page-numbering macros exist only when the section has a PrintPageNumbering
            // value.
            if (ini.HasValue(isec, "PrintPageNumbering", -1))
            {
              var printPageNumbering = TaskProcessor.Communicator.Tp_PrintPageNumbering.FromIni(ini, isec, "");
              listItem.fileMacros["ConsecutivePageNo"] = printPageNumbering.startNumber.ToString();
              listItem.fileMacros["TotalPages"] = printPageNumbering.totalPages.ToString();
            }

            printListParams.itemsList.Add(listItem);
          }
          else
          {
            log.Error("TL.Internal data exchange error");
            return RC.InvalidDataExchangePtr;
          }
        }

        // before printing!
        printListParams.CommonPrintSettings.nCopies = ini.GetInt("Query", "PrintListTimes", 1);
        // The copy count and collation are set on the common settings only after all items are
        // built, so the per-item Copies values stay on the items.
        printListParams.CommonPrintSettings.nCollate = CaldaZa.ITaskProc.ECollationMode.ByDocuments;

        // LUA hook
        if (!tlc.TryRunScript("OnStartSPJFileListPrinting", printListParams))
          return RC.Cancel;

        // And then call TP...
        log.ClearTPHelperLog();
        // The request is passed by reference; the per-item nPrintedPages and printRetcode are read
        // back from itemsList afterwards.
        rc = tlc.tpImpl.PrintFiles(ref printListParams);
        // The helper log was cleared just before the call, so only this call's helper output is
        // merged in.
        log.TryAppendFromTPHelperLog(rc, true);
        printListParams.bStartNewPrintSession = false;

        if (rc == RC.Ok)
        {
          tlc.con.Ok(" Ok \n");
          log.Info(string.Format("TL.Time spent: {0:hh\\:mm\\:ss\\.fff}", DateTime.Now - startTime));
          // Every input section is removed first, so result holds only the Result section written
          // below.
          ini.ClearSections();
          ini.SetInt("Result", "Retcode", (int)rc);
          ini.SetInt("Result", "Files", printListParams.itemsList.Count);

          var j = 0;
          foreach (var fileResult in printListParams.itemsList)
          {
            FileType ft;
            tlc.fileInfo.GetFileType(fileResult.fileMacros["SrcFileName"], out ft);
            var sSec = string.Format("F_{0}", j++);
            // Key F_j gets the printed file's directory joined with the source file name:
            // sFilePath C:\tmp\a.pdf with SrcFileName orig.docx gives C:\tmp\orig.docx. Indices 1
            // to 4 under the same key then hold the file type, printed pages, per-file return code
            // and source index.
            ini.SetString("Result", sSec, LongPath.CombineTwo(LongPath.GetParentDirectory(fileResult.sFilePath), fileResult.fileMacros["SrcFileName"]));
            ini.SetInt("Result", sSec, (int)ft, 1);
            ini.SetInt("Result", sSec, fileResult.nPrintedPages, 2);
            ini.SetInt("Result", sSec, (int)fileResult.printRetcode, 3);
            ini.SetInt("Result", sSec, fileResult.nSrcListItemIndex, 4);
          }
          result = ini.ToString();
        }
        else
          tlc.con.Error("TL.Error: " + errorDetails + "\n" + rc.GetDescription() + "\n");
      }
      catch (Exception ex)
      {
        // The exception message is appended to the caller's errorDetails, and the helper log is
        // merged with RC.InternalError under its own title.
        errorDetails = errorDetails + "\n" + ex.Message;
        log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
        return RC.InternalError;
      }

      // Reached only when PrintFiles returned, whether or not the result was Ok.
      tlc.tlapp.ForceRefreshUI();
      return rc;
    }

    /// <summary>
    /// Follows the same flow as PrintFileList, with four differences: it uses the combine-and-print
    /// request with a single PrintSettings, it has no extra-empty-page flag and no script hook (so
    /// it can't be cancelled), and additional pages keep their collage settings.
    /// </summary>
    internal RC PrintFileListAsCollage(IniFile ini, ref string result, ref string errorDetails)
    {
      var startTime = DateTime.Now;

      var listItems = ini.GetInt("Query", "FileListItems", 0);
      if (listItems == 0)
        return RC.BadFileList;

      var rc = RC.Error;
      try
      {
        // "PrintFileList_DataExchange" is exchanging data between launcher and TaskProc_client.dll
        var printListParams = new CaldaZa.ITaskProc.CombineAndPrintList_DataExchange
        {
          PrintSettings = PrintWrapper.GetPrintSettingsFromIni(ini),
          helperID = CaldaZa.ITaskProc.EHelperID.PatagamesPdfiumList,
          bStartNewPrintSession = ini.GetBool("Query", "StartPrintSession", false),
          itemsList = new List<CaldaZa.ITaskProc.CListItemData>()
        };
        // As in PrintFileList, the Query-level printer name is required for the whole list.
        if (printListParams.PrintSettings.sPrinterName.IsNullOrEmpty())
          return RC.InvalidPrinterName;

        var sDefaultPrintJobName = ini.GetString("Query", "PrintJobName");
        if (!sDefaultPrintJobName.IsNullOrEmpty())
          printListParams.sPrintJobName = sDefaultPrintJobName.ReplaceInvalidFileNameChars('_');

        for (var i = 0; i < listItems; ++i)
        {
          var isec = "F_" + i;
          var sFilePath = ini.GetString(isec, "Path");
          if (sFilePath != null)
          {
            var listItem = new CaldaZa.ITaskProc.CListItemData(null)
            {
              sFilePath = sFilePath,
              fileMacros = new Dictionary<string, string>(),
              PrintSettings = AddItemPrintSettingsFromIni(ini, isec),
              nSrcListItemIndex = ini.GetInt(isec, "ListItemNo", -1) - 1
            };

            // Drop TrayIdForPages and ColorModeForPages if isAddPage
            var isAddPage = ini.GetBool(isec, "ThisIsAdditionalPage", false);
            // Additional pages here keep whatever PagesCollage values they had, unlike in
            // PrintFileList.
            if (!isAddPage)
            {
              var tyaysActiveTrays = ini.ReadDictionary("Query", "TrayIdForPages", null);
              if (!tyaysActiveTrays.IsNullOrEmpty()) listItem.PrintSettings.TrayIDForPages = tyaysActiveTrays;

              var dict = ini.ReadDictionary("Query", "ColorModeForPages", null);
              if (!dict.IsNullOrEmpty())
                foreach (var pair in dict)
                  listItem.PrintSettings.ColorModeForPages[pair.Key] = (CaldaZa.ITaskProc.EPrinterColorMode)pair.Value;
            }

            // because of settings on tyaesPostSucceed
            if (ini.GetBool("Query", "PrintServicePageOnFrontSide", false) && isAddPage)
              listItem.bStartPrintingOnFrontSide = true;

            // Required for the same reason as in PrintFileList: the result loop indexes this key
            // for every item.
            listItem.fileMacros["SrcFileName"] = ini.GetString(isec, "SrcFilename", "");

            var sSrcFilepath = ini.GetString(isec, "SrcFilepath");
            if (sSrcFilepath != null)
              listItem.fileMacros["SrcFilepath"] = sSrcFilepath;

            //Macros text printing related. 
            //Also see MacrosWrapper.cs, TextMacro.cs, TaskProc.cs
            listItem.fileMacros["CustomText"] = ini.GetString(isec, "CustomText", "");

            var dictCustomTexts = MacrosWrapper.CustomTextsFromIni(ini, isec);
            if (dictCustomTexts != null)
            {
              foreach (var customTextIndex in dictCustomTexts.Keys)
                listItem.fileMacros["CustomText_" + customTextIndex] = dictCustomTexts[customTextIndex];
            }

            listItem.fileMacros["Copies"] = ini.GetInt(isec, "OriginalCopies", 1).ToString();
            listItem.fileMacros["Copy"] = ini.GetInt(isec, "Copy", 1).ToString();
            listItem.fileMacros["ListItemNo"] = ini.GetInt(isec, "ListItemNo", -1).ToString();
            listItem.fileMacros["SetNo"] = ini.GetInt(isec, "SetNo", 1).ToString();
            listItem.fileMacros["SetNumber"] = ini.GetInt(isec, "SetNumber", 1).ToString();
            if (ini.HasValue(isec, "PrintPageNumbering", -1))
            {
              var printPageNumbering = TaskProcessor.Communicator.Tp_PrintPageNumbering.FromIni(ini, isec, "");
              listItem.fileMacros["ConsecutivePageNo"] = printPageNumbering.startNumber.ToString();
              listItem.fileMacros["TotalPages"] = printPageNumbering.totalPages.ToString();
            }

            // A section without Path still aborts the whole list below.
            printListParams.itemsList.Add(listItem);
          }
          else
          {
            log.Error("TL.Internal data exchange error");
            return RC.InvalidDataExchangePtr;
          }
        }

        // before printing!
        printListParams.PrintSettings.nCopies = ini.GetInt("Query", "PrintListTimes", 1);
        // Set after the items are built, on the single shared PrintSettings.
        printListParams.PrintSettings.nCollate = CaldaZa.ITaskProc.ECollationMode.ByDocuments;

        // And then call TP...
        log.ClearTPHelperLog();
        // Called without a script hook, so nothing between building the request and printing can
        // stop the job.
        rc = tlc.tpImpl.PrintFiles(ref printListParams);
        log.TryAppendFromTPHelperLog(rc, true);
        printListParams.bStartNewPrintSession = false;

        if (rc == RC.Ok)
        {
          tlc.con.Ok(" Ok \n");
          log.Info(string.Format("TL.Time spent: {0:hh\\:mm\\:ss\\.fff}", DateTime.Now - startTime));
          ini.ClearSections();
          ini.SetInt("Result", "Retcode", (int)rc);
          ini.SetInt("Result", "Files", printListParams.itemsList.Count);

          var j = 0;
          foreach (var fileResult in printListParams.itemsList)
          {
            FileType ft;
            tlc.fileInfo.GetFileType(fileResult.fileMacros["SrcFileName"], out ft);
            var sSec = string.Format("F_{0}", j++);
            ini.SetString("Result", sSec, LongPath.CombineTwo(LongPath.GetParentDirectory(fileResult.sFilePath), fileResult.fileMacros["SrcFileName"]));
            ini.SetInt("Result", sSec, (int)ft, 1);
            ini.SetInt("Result", sSec, fileResult.nPrintedPages, 2);
            ini.SetInt("Result", sSec, (int)fileResult.printRetcode, 3);
            ini.SetInt("Result", sSec, fileResult.nSrcListItemIndex, 4);
          }
          // The Result layout matches PrintFileList's, so callers can parse both the same way.
          result = ini.ToString();
        }
        else
          tlc.con.Error("TL.Error: " + errorDetails + "\n" + rc.GetDescription() + "\n");
      }
      catch (Exception ex)
      {
        errorDetails = errorDetails + "\n" + ex.Message;
        log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
        return RC.InternalError;
      }

      // Skipped by every early return inside the try, as in PrintFileList.
      tlc.tlapp.ForceRefreshUI();
      return rc;
    }

    /// <summary>
    /// Starts each item from the Query-level settings read again from the ini. For additional pages
    /// with a CoverPageType it then applies the cover tray and drops the watermarks. Finally it
    /// applies the section's own keys in the order GetKeyNames returns them.
    /// </summary>
    private static CaldaZa.ITaskProc.CPrintSettings AddItemPrintSettingsFromIni(IniFile ini, string section)
    {
      //order of settings, i.e. setting PageOrientation can change PageSize so SourceTray settings needs to be set after this.
      //2015-09-22 Added submission of more settings through Spooler SubmitJob command

      var printSettings = PrintWrapper.GetPrintSettingsFromIni(ini);

      // New covering tray, Covering sheet
      if (ini.GetBool(section, "ThisIsAdditionalPage", false) && ini.HasValue(section, "CoverPageType", -1))
      {
        // -3 serves as a "no change" marker. With CoverPageType=Cover and CoversTrayID=7,
        // nSourceTrayID becomes 7; if CoversTrayID is missing, or the type matches no case,
        // nSourceTrayID keeps its Query-level value.
        var cpType = (CoverPageType)ini.GetInt(section, "CoverPageType", -1);
        unchecked { var tray = (CaldaZa.ITaskProc.ESourceTrayId)(-3);
          switch (cpType)
          {
            case CoverPageType.Cover:
            case CoverPageType.EndCover: tray = (CaldaZa.ITaskProc.ESourceTrayId)ini.GetInt("Query", "CoversTrayID", -3); break;
            case CoverPageType.AllAttachments: tray = (CaldaZa.ITaskProc.ESourceTrayId)ini.GetInt("Query", "AllAttachmentCoverTrayID", -3); break;
            case CoverPageType.AttachmentCover:
            case CoverPageType.AttachmentEndCover: tray = (CaldaZa.ITaskProc.ESourceTrayId)ini.GetInt("Query", "AttachmentCoverTrayID", -3); break;
            case CoverPageType.FolderCover: tray = (CaldaZa.ITaskProc.ESourceTrayId)ini.GetInt("Query", "FolderCoverTrayID", -3); break; }
          if (tray != (CaldaZa.ITaskProc.ESourceTrayId)(-3)) printSettings.nSourceTrayID = (int)tray;
        }
        // Also drop watermarks settings for Add Pages
        printSettings.printInWatermarks = null;
      }

      // A null key list becomes empty, so only the Query-level settings apply. Keys not handled in
      // the switch, such as Path, are ignored. A SourceTrayID key in the section overrides any
      // cover tray set above, because this loop runs later.
      var names = ini.GetKeyNames(section) ?? new List<string>();
      foreach (var sEntry in names)
      {
        switch (sEntry)
        {
          case "ColorMode": printSettings.nColorMode = (CaldaZa.ITaskProc.EPrinterColorMode)ini.GetInt(section, sEntry, -1); break;
          case "PrintAsImage": printSettings.bPrintAsImage = ini.GetBool(section, sEntry, false); break;
          case "VectorizeText": printSettings.bVectorizeText = ini.GetBool(section, sEntry, false); break;
          case "ReverseOrder": printSettings.nReverseOrder = (CaldaZa.ITaskProc.EPrintOrder)ini.GetInt(section, sEntry, 0); break;
          // This per-item copy count lives on the item; the caller's PrintListTimes changes only
          // the common settings.
          case "Copies": printSettings.nCopies = ini.GetInt(section, sEntry, 1); break;
          case "PageOrientation": printSettings.nPageOrientation = (CaldaZa.ITaskProc.EPageOrientation)ini.GetInt(section, sEntry, (int)CaldaZa.ITaskProc.EPageOrientation.AsInDocument); break; //Default orientation
          case "DuplexMode":
            printSettings.nDuplexMode = (CaldaZa.ITaskProc.EDuplexMode)ini.GetInt(section, sEntry, (int)CaldaZa.ITaskProc.EDuplexMode.AsInPrinter); //Default mode
            break;
          case "PaperSizeID":
            printSettings.nPaperSizeID = ini.GetInt(section, sEntry, -2); break; //2015-09-24 Default size didn't work in L156
          case "SourceTrayID":
            printSettings.nSourceTrayID = ini.GetInt(section, sEntry, -2); break;
          case "ResolutionID": printSettings.nResolutionID = ini.GetInt(section, sEntry, -999); break; //Default printer resolution
          case "AutoRotate": printSettings.nAutoRotate = (CaldaZa.ITaskProc.EAutoRotation)ini.GetInt(section, sEntry, (int)CaldaZa.ITaskProc.EAutoRotation.Clockwise); break;
          case "HorAlign": printSettings.nHorAlign = (CaldaZa.ITaskProc.EHAlign)ini.GetInt(section, sEntry, (int)CaldaZa.ITaskProc.EHAlign.Left); break;
          case "VerAlign": printSettings.nVerAlign = (CaldaZa.ITaskProc.EVAlign)ini.GetInt(section, sEntry, (int)CaldaZa.ITaskProc.EVAlign.Top); break;
          case "ScaleMode": printSettings.nScaleMode = (CaldaZa.ITaskProc.EScaleMode)ini.GetInt(section, sEntry, (int)CaldaZa.ITaskProc.EScaleMode.AsIs); break;
          case "ZoomLevel": printSettings.nZoomPercent = ini.GetInt(section, sEntry, 100); break;
          case "HorOffset": printSettings.nHorOffset = ini.GetInt(section, sEntry, 0); break;
          case "VerOffset": printSettings.nVerOffset = ini.GetInt(section, sEntry, 0); break;
          case "PrintCutMarks": printSettings.bPrintCutMarks = ini.GetBool(section, sEntry, false); break;
          //2015-09-22 Added to give more control over the printing through Spooler SubmitJob Command
          case "Overprint": printSettings.bOverprint = ini.GetBool(section, sEntry, false); break;
        }
      }

      return printSettings;
    }
  }
}
