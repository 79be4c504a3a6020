/*
 * Builds the About window and fills it with the build time, the free-version title and licence
 * notice, and the main window's running total of converted documents. It also shows a list of
 * conversion apps. The list is filled in two passes over the main window's possible apps, so
 * usable apps appear before unusable ones. Each app is wrapped in an AppEntry, whose Name, Exts,
 * ForeColor and FileIconImagePath properties the list binds to. The buttons open links through
 * Process.Start or show a message box about third-party components.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Media;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Controls;

namespace DocuFreezer
{
   /// <summary>
   /// Interaction logic for AboutDialog.xaml
   /// </summary>
   public partial class AboutDialog : Window
   {
      /// <summary>
      /// One row of the app list. It is built either from a comma-separated extension string for
      /// the internal engine or from an app info record. canUse decides both the text colour and
      /// whether an icon is loaded.
      /// </summary>
      public class AppEntry
      {
         private bool canUse;
         private string _name;
         private string _exts;
         private string _fullpath;
         public AppEntry(string ii)
         {
            _name = "Internal Engine";
            canUse = true;
            // Trims commas and spaces at the ends, then removes a single space after each comma
            // before splitting. For example, " doc, pdf,doc ," becomes "doc, pdf,doc", then
            // "doc,pdf,doc", then the parts [doc, pdf, doc].
            string[] sa = ii.Trim(new char[] { ',', ' ' }).Replace(", ", ",").Split(','); // ignore spaces after comma in our checking
            var extsArr = new List<string>();
            foreach (var key in sa)
            {
               // Keeps the first occurrence of each extension in its original order, so the
               // example above gives "doc, pdf".
               if (!extsArr.Contains(key))
                  extsArr.Add(key);
            }
            _exts = string.Join(", ", extsArr);
         }
         public AppEntry(Utils.AppsInfo.AppItemInfo rhs)
         {
            _name = rhs.name;
            _fullpath = rhs.exePath;
            // Any status other than CanUsed greys the row out and puts a message in the extensions
            // column instead of extensions. GhostPCL gets a contact-support message, and every
            // other app gets "-not installed-".
            if (rhs.status != Const.AppStatus.CanUsed)
            {
               canUse = false;
               _exts = rhs.type == Const.AppId.GhostPCL ?
                  "Please, contact support for instructions" : "-not installed-";
            }
            else
            {
               canUse = true;
               // Semicolon-separated extensions are shown comma-separated, so "doc;docx" becomes
               // "doc, docx".
               _exts = rhs.exts.Replace(";", ", ");
            }
         }
         public string Name { get { return _name; } }
         public string Exts { get { return _exts; } }
         public SolidColorBrush ForeColor
         {
            get
            {
               if (!canUse)
                  return Brushes.DarkGray;
               return Brushes.Black;
            }
         }
         public ImageSource FileIconImagePath
         {
            get
            {
               // An icon is loaded only for a usable app with a non-empty path. Otherwise the
               // getter returns null and the row shows no image.
               if (canUse && _fullpath != "")
                  return Utils.Func.GetIcon(_fullpath, true);
               return null;
            }
         }
      }

      readonly ObservableCollection<AppEntry> apps = new ObservableCollection<AppEntry>();

      public AboutDialog()
      {
         (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
         InitializeComponent();

         var mw = Application.Current.MainWindow as MainWindow;
         // This runs before the loops below read mw.tpc.appInfo.
         mw.tpc.FillConversionsList();
         BuiltText_txt.Text = "Built on " + Utils.Func.GetBuildTimeAsString();
         AppName_txt.Text = string.Format("{0} {1}.{2} (free version)",
                                          "DocuFreezer",
                                          3, 0);
         OrderCommercialVersionNow_btn.Visibility = Visibility.Visible;
         License_txt.Text = "Free version is for non-commercial purposes only";
         License_txt.Foreground = new SolidColorBrush(Utils.Func.ToColor(0xFFCF2828));
         GlobalCounterOk_txt.Text = string.Format("{0} has already helped you convert {1} documents in total since you installed it.",
                                                  "DocuFreezer", mw.GlobalCounterOk);

         // First pass: only apps whose info exists and has status CanUsed. Apps for which
         // GetAppInfo returns null are left out of both passes.
         foreach (Const.AppId app in mw.tpc.allPossibleApps)
         {
            var appInfo = mw.tpc.appInfo.GetAppInfo(app);
            if ((appInfo != null) && (appInfo.status == Const.AppStatus.CanUsed))
            {
               var appE = new AppEntry(appInfo);
               apps.Add(appE);
            }
         }

         // Second pass: apps with any other status, added after all usable ones.
         foreach (Const.AppId app in mw.tpc.allPossibleApps)
         {
            var appInfo = mw.tpc.appInfo.GetAppInfo(app);
            if ((appInfo != null) && (appInfo.status != Const.AppStatus.CanUsed))
            {
               var appE = new AppEntry(appInfo);
               apps.Add(appE);
            }
         }

         // The list binds to the collection after both passes have filled it.
         AppList.DataContext = apps;
      }

      private void About_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
      {
         // Hands the hyperlink's URI to the shell, which opens it with the default handler.
         Process.Start(e.Uri.ToString());
      }

      private void Ok_btn_Click(object sender, RoutedEventArgs e)
      {
         Close();
      }

      private void RequestNewFeature_btn_Click(object sender, RoutedEventArgs e)
      {
         Process.Start((Application.Current as App).GetContactSupportLink("about", "df-about-frequest"));
      }

      private void OrderCommercialVersionNow_btn_Click(object sender, RoutedEventArgs e)
      {
         Process.Start((Application.Current as App).GetOrderLink("about", "df-about"));
      }

      private void ThirdPartyComponents_btn_Click(object sender, RoutedEventArgs e)
      {
         StyledMessageBox.Show("Some features of the application are based on Qt framework used by LGPL license." +
                               "Qt source codes are accessible to download for free from: http://qt-project.org/",
                               "Third-party components",
                               MessageBoxButton.OK,
                               MessageBoxImage.Asterisk);
      }
   }
}
