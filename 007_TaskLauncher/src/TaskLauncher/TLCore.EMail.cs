/*
 * Handles incoming-mail and SMTP requests passed in as INI data: checking a POP3 or IMAP mailbox,
 * downloading matching messages into a folder, applying delete, move or mark-as-read actions to
 * messages, and checking an SMTP connection. Each method reads its settings from the ini, builds a
 * POP3 or IMAP data-exchange object from them and hands it to tpImpl. The incoming-mail methods
 * first get an OAuth 2.0 access token; the SMTP check does not. On success the same ini is
 * cleared, refilled with a Result section and returned as text through result. On failure, details
 * go into errorDetails and the helper log may be appended. The UI is refreshed after every request
 * except when the SMTP check throws.
 */
using CaldaZa;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using TaskProcessor.Communicator;
using Utils;

namespace TaskLauncher
{
  using static ITaskProc;

  // ****************************************************************************************
  // Actions calling \TaskProcessor\TPHelper.dll
  // ****************************************************************************************
  partial class TLCore
  {
    /// <summary>
    /// Connects with the IncomingEMail settings and reports how many messages the mailbox holds.
    /// The count is written as MsgCount, and any IMAP connection warning as Warning.
    /// </summary>
    RC CheckMailBoxSettings(IniFile ini, ref string result, ref string errorDetails)
    {
      var warnings = default(string);
      // rc starts as NotImplemented, so an early return that happens before tpImpl is called
      // reaches the finally block with a non-Ok rc and takes the error branch.
      var rc = RC.NotImplemented;
      // The catch block appends the full helper log and sets this flag, so the finally block
      // appends only the verbose log, and only when the catch did not already do so.
      var isTPLogAppended = false;
      var iMails = default(int);

      try
      {
        var ims = TaskProcessor.Communicator.Tp_IncomingEMailSettings.FromIni(ini, "IncomingEMail");

        string oauth20AccessToken;
        // If no token can be made, the method returns ConnectFailed; the finally block still runs
        // and sees rc unchanged as NotImplemented.
        if (TryGenerateOAuth20Token(ims, ref errorDetails, out oauth20AccessToken) != RC.Ok)
        {
          return RC.ConnectFailed;
        }

        if (ims.serverType == TaskProcessor.Communicator.Tp_IncomingEMailSettings.Type.POP3)
        {
          var popwrk = new POP3_CheckMailBoxSettings_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sHostName = ims.server,
            nServerPort = ims.port,
            ssl = ims.ResolveAutoSsl()
          };
          // The POP3 message count is only taken when the check succeeds; on failure the helper's
          // own error text is added to errorDetails.
          rc = tpImpl.CheckPOP3MailBoxSettings(ref popwrk);
          if (rc == RC.Ok)
            iMails = popwrk.totalMessageCount;
          else
          {
            // A newline is added before the new text only when errorDetails already holds
            // something, so the parts stay on separate lines.
            if (!errorDetails.IsEmpty())
              errorDetails += "\n";
            errorDetails += popwrk.errorDetails;
          }
        }
        else
        {
          var imapwrk = new IMAP_CheckConnection_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sImapSrv = ims.server,
            nServerPort = ims.port,
            sImapStartFolder = ims.startFolder,
            ssl = ims.ResolveAutoSsl(),
            ims = ims
          };
          rc = tpImpl.CheckIMAPConnection(ref imapwrk);

          // Unlike the POP3 branch, the IMAP count and warning are read whatever rc is, but they
          // are only written to the result when rc is Ok.
          iMails = imapwrk.messageCount;

          if (!imapwrk.connectionWarning.IsNullOrEmpty())
            warnings += imapwrk.connectionWarning;
          if (rc != RC.Ok)
          {
            if (!errorDetails.IsEmpty())
              errorDetails += "\n";
            errorDetails += imapwrk.errorDetails;
          }
        }
      }
      catch (Exception ex)
      {
        // Returning from the catch block still runs the finally block before the method leaves.
        errorDetails += "\n" + ex.Message;
        log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
        isTPLogAppended = true;
        return RC.InternalError;
      }
      finally
      {
        // Only a successful check produces result text; on failure result is left as the caller
        // passed it.
        if (rc == RC.Ok)
        {
          con.Ok(string.Format("Ok; {0} message(s) found\n", iMails));

          // Clearing the sections drops the input settings, so result holds just the Result
          // section, e.g. Retcode plus MsgCount=3 after three messages were found.
          ini.ClearSections();
          ini.SetInt("Result", "Retcode", (int)rc);
          ini.SetInt("Result", "MsgCount", iMails);
          if (!warnings.IsNullOrEmpty())
            ini.SetString("Result", "Warning", warnings);
          result = ini.ToString();
        }
        else
        {
          if (!isTPLogAppended)
            log.TryAppendFromTPHelperLog_IfVerbose(rc, true);

          con.Error("Error: " + rc.GetDescription() + "\n");
        }

        tlapp.ForceRefreshUI();
      }

      return rc;
    }

    /// <summary>
    /// Downloads messages in two phases: it first asks the server for a list of matching messages,
    /// then fetches the chosen unique IDs into the Query OutFolder. It reports each saved file name
    /// and message ID.
    /// </summary>
    RC GetEMailMessages(IniFile ini, ref string result, ref string errorDetails)
    {
      var rc = RC.NotImplemented;
      // This stays null when no phase yields files, which is why the finally block checks it with
      // IsNullOrEmpty and ?. before use.
      List<CMessageFileData> mffd = null;
      var isTPLogAppended = false;

      try
      {
        var ims = TaskProcessor.Communicator.Tp_IncomingEMailSettings.FromIni(ini, "IncomingEMail");

        string oauth20AccessToken;
        if (TryGenerateOAuth20Token(ims, ref errorDetails, out oauth20AccessToken) != RC.Ok)
        {
          return RC.ConnectFailed;
        }

        if (ims.serverType == TaskProcessor.Communicator.Tp_IncomingEMailSettings.Type.POP3)
        {
          // ims.arrivedSince is a span in ticks; one day's worth (864000000000) makes arrivedSince
          // 24 hours before now. arrivedBefore reaches one minute past now.
          var popwrkMFL = new POP3_MessageInfoList_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sHostName = ims.server,
            nServerPort = ims.port,
            ssl = ims.ResolveAutoSsl(),
            filters = new MailInputFilters
            {
              arrivedSince = DateTime.Now - TimeSpan.FromTicks(ims.arrivedSince),
              arrivedBefore = DateTime.Now + TimeSpan.FromMinutes(1),
              subject = ims.subject,
              from = ims.from
            }
          };

          // Returning here leaves mffd null, so a non-Ok rc is reported and nothing is written to
          // result.
          rc = tpImpl.GetPOP3MessageInfoList(ref popwrkMFL);
          if (rc != RC.Ok)
            return rc;

          // An empty list is a success with no files, giving MessagesCount 0 and a plain "Ok" on
          // the console.
          if (popwrkMFL.messageInfoList.IsNullOrEmpty())
            return RC.Ok;

          // The word and attachment filters are only given to the fetch phase, while date, subject
          // and sender went to the list phase. OutFolder is read here, before the finally block
          // clears the ini.
          var popwrkFF = new POP3_Messages_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sHostName = ims.server,
            nServerPort = ims.port,
            ssl = ims.ResolveAutoSsl(),
            sOutFolder = ini.GetString("Query", "OutFolder"),
            nOverwriteExistingFile = ExistingFileActions.CreateNewFile,
            mw = new MacrosWrapper { outFileNameTemplate = @"{SrcFileName}.{DstFileExt}" },
            filters = new MailInputFilters
            {
              hasTheWords = ims.hasTheWords,
              doesntHaveWords = ims.doesntHaveWords,
              hasAttachment = ims.HasAttachment2Bool()
            }
          };

          // Only the messages that passed the list phase are fetched, and they are named by their
          // unique IDs.
          foreach (var mi in popwrkMFL.messageInfoList)
            popwrkFF.saMessageUniqueIDs.Add(mi.sUniqueID);

          rc = tpImpl.GetPOP3Messages(ref popwrkFF);
          if (rc == RC.Ok)
            mffd = popwrkFF.saOutFilesList;
        }
        else
        {
          // The IMAP window is widened by one day on each side. With arrivedSince equal to 2 days,
          // the search runs from now minus 3 days to now plus 1 day; the exact cut is made further
          // down.
          var imapwrkML = new IMAP_MessagesList_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sImapSrv = ims.server,
            sImapStartFolder = ims.startFolder,
            nServerPort = ims.port,
            ssl = ims.ResolveAutoSsl(),
            bOnlyUnreadMessages = ims.getOnlyUnreadMessages,
            /*
						   Note: The server usually ignores the Timezone from the client so we need to assume that dates 
						   are in a common timezone - let's say UTC-0. To be safe, we're subtracting 1 day from 
						   the arrivedSince field, but because the MessagesFilter doesn't hold the time, that earliest 
						   messages will be included to a query.
						*/
            arrivedSince = DateTime.Now - TimeSpan.FromTicks(ims.arrivedSince) - TimeSpan.FromDays(1),
            arrivedBefore = DateTime.Now + TimeSpan.FromDays(1),
            sFromContains = ims.from,
            sSubjectContains = ims.subject
          };

          if (!ims.hasTheWords.IsNullOrEmpty())
          {
            // Null values seem to create trouble with LinQ, so filter these out.
            ims.hasTheWords = ims.hasTheWords.Where(x => !x.IsNullOrEmpty()).ToList();
            // Checked a second time because every entry may have been empty, and an empty list
            // must not become a body search.
            if (!ims.hasTheWords.IsNullOrEmpty())
            {
              // The wanted words are combined with eOr, while the unwanted words further down use
              // eAnd.
              imapwrkML.saBodyContains = new CSearchParameter
              {
                nConcatenationMode = EConcatenationMode.eOr,
                saStrings = ims.hasTheWords
              };
              log.Info("\"hasTheWords\" present");
            }
          }

          if (!ims.doesntHaveWords.IsNullOrEmpty())
          {
            // Null values seem to create trouble with LinQ, so filter these out.
            ims.doesntHaveWords = ims.doesntHaveWords.Where(x => !x.IsNullOrEmpty()).ToList();
            if (!ims.doesntHaveWords.IsNullOrEmpty())
            {
              imapwrkML.saBodyNotContains = new CSearchParameter
              {
                nConcatenationMode = EConcatenationMode.eAnd,
                saStrings = ims.doesntHaveWords
              };
              log.Info("\"doesntHaveWords\" present");
            }
          }

          rc = tpImpl.GetIMAPMessagesList(ref imapwrkML);
          if (rc != RC.Ok)
            return rc;

          // Nothing is fetched when the list is empty, and the finally block reports success with
          // no files.
          if (imapwrkML.messagesList.IsNullOrEmpty())
          {
            log.Info("no email(s) found");
            return RC.Ok;
          }

          /*
					  At least in case of iCloud, the IMAP server SEARCH (SINCE|BEFORE) is by day-matching only.
						Therefore we apply an another filter to have an exact match against the arrivedSince
						parameter
				  */
          var iLeft = imapwrkML.messagesList.Count;

          // TotalDays turns the tick span into days for the log, e.g. 2 for a two-day span.
          if (ims.getOnlyUnreadMessages)
            log.Info($"found {iLeft} email(s) from {TimeSpan.FromTicks(ims.arrivedSince).TotalDays} day(s) ago, showing only unread emails");
          else
            log.Info($"found {iLeft} email(s) from {TimeSpan.FromTicks(ims.arrivedSince).TotalDays} day(s) ago");

          // The loop walks backwards so that RemoveAt does not shift the indices still to be
          // visited. A message 2.5 days old, returned by the day-widened search for a 2-day span,
          // is dropped here.
          for (var i = imapwrkML.messagesList.Count - 1; i >= 0; i--)
          {
            var msgData = imapwrkML.messagesList[i];
            if (msgData.msgDate < DateTime.Now - TimeSpan.FromTicks(ims.arrivedSince))
              imapwrkML.messagesList.RemoveAt(i);
          }

          // The log line is written only when the exact date filter actually removed something.
          if (imapwrkML.messagesList.Count != iLeft)
          {
            iLeft = imapwrkML.messagesList.Count;
            log.Info($"{iLeft} messages left after exact date filter");
          }

          // Messages are asked to stay unread when either the processed or the failed mark-as-read
          // setting is false, so that the later action step can set the read state per message.
          var imapwrkF = new IMAP_Messages_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sImapSrv = ims.server,
            sImapStartFolder = ims.startFolder,
            nServerPort = ims.port,
            ssl = ims.ResolveAutoSsl(),
            sOutFolder = ini.GetString("Query", "OutFolder"),
            nOverwriteExistingFile = ExistingFileActions.CreateNewFile,
            mw = new MacrosWrapper { outFileNameTemplate = @"{SrcFileName}.{DstFileExt}" },
            bKeepMessageUnread = ims.processedMarkAsRead == false || ims.failedMarkAsRead == false
          };

          foreach (var mi in imapwrkML.messagesList)
          {
            bool hasAttachment;
            // HasAttachment2Bool gives a nullable bool. When it is null, every message passes;
            // when it has a value, only messages whose bHasAttachment equals it are fetched.
            if (ims.HasAttachment2Bool() is bool bHasAttachment)
            {
              hasAttachment = bHasAttachment;
              if (mi.bHasAttachment != hasAttachment)
                continue;
            }
            imapwrkF.saMessageUniqueIDs.Add(mi.sUniqueID);
          }
          // iLeft now counts the IDs actually queued for fetching, so the log line shows how many
          // the attachment filter left.
          if (imapwrkF.saMessageUniqueIDs.Count != iLeft)
          {
            iLeft = imapwrkF.saMessageUniqueIDs.Count;
            log.Info($"{iLeft} messages left after attachment and size filter");
          }

          // Only a successful fetch supplies the saved-file list for the result.
          rc = tpImpl.GetIMAPMessages(ref imapwrkF);
          if (rc == RC.Ok)
            mffd = imapwrkF.saOutFilesList;
        }
      }
      catch (Exception ex)
      {
        errorDetails += "\n" + ex.Message;
        log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
        isTPLogAppended = true;
        return RC.InternalError;
      }
      finally
      {
        if (rc == RC.Ok)
        {
          if (!mffd.IsNullOrEmpty())
            con.Ok(string.Format("Ok; {0} message(s) received\n", mffd.Count));
          else
            con.Ok("Ok\n");

          ini.ClearSections();
          ini.SetInt("Result", "Retcode", (int)rc);
          // mffd is null when no messages were found, so the count falls back to 0.
          ini.SetInt("Result", "MessagesCount", mffd?.Count ?? 0);
          if (!mffd.IsNullOrEmpty())
          {
            // File names and message unique IDs are written to the Query section under indexed F_
            // keys, with the second call passing 1 so the IDs are kept apart from the names.
            ini.SetIndexedStrings(mffd.Select(x => x.m_sFileName).ToList(), "Query", "F_");
            ini.SetIndexedStrings(mffd.Select(x => x.m_sMessageUniqueID).ToList(), "Query", "F_", 1);
          }
          result = ini.ToString();
        }
        else
        {
          if (!isTPLogAppended)
            log.TryAppendFromTPHelperLog_IfVerbose(rc, true);

          con.Error("Error: " + rc.GetDescription() + "\n");
        }

        tlapp.ForceRefreshUI();
      }

      return rc;
    }

    /// <summary>
    /// Applies per-message actions described in the ini. Query/MessagesCount gives n, and sections
    /// M_0 to M_(n-1) each describe one message, e.g. n=3 reads M_0, M_1 and M_2.
    /// </summary>
    RC DoEMailMessagesAction(IniFile ini, ref string result, ref string errorDetails)
    {
      var rc = RC.NotImplemented;
      var isTPLogAppended = false;

      try
      {
        var ims = TaskProcessor.Communicator.Tp_IncomingEMailSettings.FromIni(ini, "IncomingEMail");

        string oauth20AccessToken;
        if (TryGenerateOAuth20Token(ims, ref errorDetails, out oauth20AccessToken) != RC.Ok)
        {
          return RC.ConnectFailed;
        }

        if (ims.serverType == TaskProcessor.Communicator.Tp_IncomingEMailSettings.Type.POP3)
        {
          var wrk = new POP3_MessagesDelete_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sHostName = ims.server,
            nServerPort = ims.port,
            ssl = ims.ResolveAutoSsl()
          };

          // A missing or zero count gives no entries to act on; the call is still made.
          var nMessagesCount = ini.GetInt("Query", "MessagesCount");
          for (var i = 0; i < nMessagesCount; i++)
          {
            var pm = TaskProcessor.Communicator.Tp_EMailPostProcess.FromIni(ini, string.Format("M_{0}", i));
            // POP3 can only delete, so Move actions and markAsRead entries are ignored in this
            // branch.
            if (pm.action == TaskProcessor.Communicator.Tp_IncomingEMailSettings.PostProcessAction.Delete)
            {
              wrk.saMessageUniqueIDs.Add(pm.uid);
            }
          }

          // Do work
          rc = tpImpl.DeletePOP3Messages(ref wrk);
        }
        else
        {
          var wrk = new IMAP_MessagesActions_DataExchange
          {
            authentication = (EImapAuthentication)ims.authentication,
            sAccessToken = oauth20AccessToken,
            sUserName = ims.userName,
            sPassword = ims.password,
            sImapSrv = ims.server,
            sImapStartFolder = ims.startFolder,
            nServerPort = ims.port,
            ssl = ims.ResolveAutoSsl()
          };

          var nMessagesCount = ini.GetInt("Query", "MessagesCount");
          for (var i = 0; i < nMessagesCount; i++)
          {
            var pm = TaskProcessor.Communicator.Tp_EMailPostProcess.FromIni(ini, string.Format("M_{0}", i));
            // Each message gets its own action dictionary, keyed by action so that no action can
            // appear twice for one message.
            var ca = new CMessageAction
            {
              sUniqueID = pm.uid,
              acts = new Dictionary<EMessageAction, string>()
            };

            // Mark-as-read is combined with whichever delete or move action follows; those flag
            // actions carry an empty string as their value.
            if (pm.markAsRead)
              ca.acts[EMessageAction.eMarkAsRead] = "";
            // Delete takes precedence through the else-if, so a message is never both removed and
            // moved; a move carries the target folder as its value.
            if (pm.action == TaskProcessor.Communicator.Tp_IncomingEMailSettings.PostProcessAction.Delete)
              ca.acts[EMessageAction.eRemove] = "";
            else if (pm.action == TaskProcessor.Communicator.Tp_IncomingEMailSettings.PostProcessAction.Move)
              ca.acts[EMessageAction.eMoveToServersFolder] = pm.folder;

            // The message is added even when it has no actions at all, and the helper receives it
            // with an empty dictionary.
            wrk.msgsActions.Add(ca);
          }

          // Do work
          rc = tpImpl.DoIMAPMessageActions(ref wrk);
        }
      }
      catch (Exception ex)
      {
        errorDetails += "\n" + ex.Message;
        log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
        isTPLogAppended = true;
        return RC.InternalError;
      }
      finally
      {
        // Success returns only Retcode; the per-message sections are cleared from the ini.
        if (rc == RC.Ok)
        {
          con.Ok("Ok\n");

          ini.ClearSections();
          ini.SetInt("Result", "Retcode", (int)rc);
          result = ini.ToString();
        }
        else
        {
          if (!isTPLogAppended)
            log.TryAppendFromTPHelperLog_IfVerbose(rc, true);

          con.Error("Error: " + rc.GetDescription() + "\n");
        }

        tlapp.ForceRefreshUI();
      }

      return rc;
    }

    /// <summary>
    /// Tests an SMTP login using the Query section settings; no OAuth token is made here.
    /// </summary>
    RC CheckSmtpSettings(IniFile ini, ref string result, ref string errorDetails)
    {
      var rc = RC.NotImplemented;
      var isTPLogAppended = false;

      try
      {
        // The ssl value is converted to ITaskProc.SslMode, and authentication to
        // ESmtpAuthentication, to fit the exchange object.
        var ssets = Tp_SMTPServerSettings.FromIni(ini, "Query");
        var wrk = new SMTP_SendMessages_DataExchange
        {
          sServerName = ssets.server,
          ssl = (ITaskProc.SslMode)ssets.ResolveAutoSsl(),
          authentication = (ESmtpAuthentication)ssets.authentication,
          nServerPort = ssets.port,
          sUserName = ssets.userName,
          sPassword = ssets.password
        };

        rc = tpImpl.CheckSMTPConnection(ref wrk);
        if (rc != RC.Ok)
        {
          if (!errorDetails.IsEmpty())
            errorDetails += "\n";
          // The text added on failure is the helper's loginErrorDetails.
          errorDetails += wrk.loginErrorDetails;
        }
      }
      catch (Exception ex)
      {
        errorDetails += "\n" + ex.Message;
        log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
        isTPLogAppended = true;
        // Unlike the other methods there is no finally block, so this return skips the console
        // message and the UI refresh below.
        return RC.InternalError;
      }

      // Reporting runs only after the try block has completed normally, which gives the same Ok or
      // Error output as the other methods.
      if (rc == RC.Ok)
      {
        con.Ok("Ok\n");

        ini.ClearSections();
        ini.SetInt("Result", "Retcode", (int)rc);
        result = ini.ToString();
      }
      else
      {
        if (!isTPLogAppended)
          log.TryAppendFromTPHelperLog_IfVerbose(rc, true);

        con.Error("Error: " + rc.GetDescription() + "\n");
      }

      tlapp.ForceRefreshUI();

      return rc;
    }
  }
}
