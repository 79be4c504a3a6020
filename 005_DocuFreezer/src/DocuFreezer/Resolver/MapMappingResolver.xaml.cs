/*
 * A dialog that lists applications and records the user's choices. Accept and Decline both close
 * it with DialogResult true, and only _Connection tells the two apart. AddApps copies the items
 * selected in AppList into a new AppsInfo and appends them to NoticeWindows.AppsInfoSingleton
 * before closing. OK only hides the window. The nested FieldAccount class is a display row: it
 * exposes a name, an extensions string, a text colour and an icon, and its two constructors
 * separate plain named entries from application entries.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using DocuFreezer.Bridges;
using DocuFreezer.Instances;
using Utils;

namespace DocuFreezer.Resolver
{
    /// <summary>
    /// Interaction logic for MapMappingResolver.xaml
    /// </summary>
    public partial class MapMappingResolver : Window
    {
        #region Fields (3) 

        private ObservableCollection<FieldAccount> _apps;

        private EventWrapper _events;

        private bool _Connection;

        #endregion Fields 

        #region Constructors (1) 

        public MapMappingResolver() : base()
        {
            InitializeComponent();

            _Connection = false;
        }

        #endregion Constructors 

        #region Methods (6) 

        // Private Methods (6) 

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // OK hides the window without setting DialogResult, unlike the other buttons.
            Visibility = Visibility.Hidden;
        }

        private void Hyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            Utils.ProcessNS.Start(e.Uri.AbsoluteUri);
            e.Handled = true;
        }

        private void Accept_Click(object sender, RoutedEventArgs e)
        {
            _Connection = true;
            DialogResult = true;
        }

        private void Decline_Click(object sender, RoutedEventArgs e)
        {
            _Connection = false;
            // Declining still closes with true, so callers must check _Connection to know the
            // answer.
            DialogResult = true;
        }

        private void AddApps_Click(object sender, RoutedEventArgs e)
        {
            var logFilesContainer = new AppsInfo();
            foreach (var appitem in AppList.SelectedItems)
            {
               // Each selected item is cast to AppItemInfo before it is added.
               var appdata = appitem as AppsInfo.AppItemInfo;
               logFilesContainer.Add(appdata);
            }

            // The selected items are appended to the shared singleton in one AddRange call.
            NoticeWindows.AppsInfoSingleton.AddRange(logFilesContainer);

            DialogResult = true;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
        }

        #endregion Methods 

        #region Nested Classes (1) 

        public class FieldAccount
        {
            #region Fields (4) 

            /// <summary>
            /// This is true only for rows built from an AppItemInfo, and it decides ForeColor.
            /// </summary>
            private bool _isApp;

            private string _exts;

            private string _name;

            private string _iconPath;

            #endregion Fields 

            #region Constructors (2) 

            public FieldAccount(string name)
            {
                _name = name;
                // Plain entries show "..." as their extensions and have no icon path, so
                // FileIconImagePath returns null for them.
                _exts = "...";
                _isApp = false;
            }

            public FieldAccount(Utils.AppsInfo.AppItemInfo app)
            {
                _name = app.AppName;
                _exts = app.AppExts;
                _isApp = true;
                // An application without an add-on gets the exe icon, and one with an add-on gets
                // the plugin icon.
                if (app.AppAddOn == null)
                    _iconPath = @"pack://application:,,,/DocuFreezer;component/images/exe_48.ico";
                else
                    _iconPath = @"pack://application:,,,/DocuFreezer;component/images/plugin_48.ico";
            }

            #endregion Constructors 

            #region Properties (4) 

            public string Name
            {
                get
                {
                    return _name;
                }
            }

            public string Exts
            {
                get
                {
                    return _exts;
                }
            }

            public SolidColorBrush ForeColor
            {
                get
                {
                    // Application rows are drawn in blue, and plain name rows in black.
                    return _isApp ? App.BlueBrush : App.BlackBrush;
                }
            }

            public ImageSource FileIconImagePath
            {
                get
                {
                    // A new image source is built from the pack URI on each read.
                    return (_iconPath == null) ? null : Utils.Misc.GetAnImageImageSource(_iconPath);
                }
            }

            #endregion Properties 
        }

        #endregion Nested Classes 
    }
}
