/*
 * Shows name and value entries in a data grid under a caller-given title and, on OK, snapshots the
 * grid's collection into m_SelectedFormats. The constructor copies the caller's entries into an
 * ObservableCollection bound to the grid. Any rows added or removed through the grid therefore
 * change that collection, not the caller's list.
 */
#pragma warning disable CS1591,CS1573,CS0419,CS0168,CS8019,CS1570,CS1584,CS1658,CS0108,CS0114,CA1416

using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace System.Maps {
    
    
    /// <summary>
    /// ChooseFormatOfDateTimeText_wnd
    /// </summary>
    public class ValIssuer : global::System.Windows.Window, global::System.Windows.Markup.IComponentConnector {
        
        internal global::System.Windows.Controls.DataGrid List_grd;
        
        internal global::System.Windows.Controls.Button Ok_btn;

        private bool _contentLoaded = false;
        
        private readonly ObservableCollection<BroadcasterInfo> m_Formats;
        private List<BroadcasterInfo> m_SelectedFormats;

        /// <summary>
        /// Constructor
        /// </summary>
        public ValIssuer(string title, List<BroadcasterInfo> ord) {
            InitializeComponent();
            Title = title;
            m_Formats = [];
            // Entries are added by reference, so any property change made to an entry alters the
            // caller's own BroadcasterInfo objects.
            foreach (BroadcasterInfo item in ord) {
                m_Formats.Add(item);
            }
            List_grd.ItemsSource = m_Formats;
        }

        /// <summary>
        /// Event handler. Called when the OK button is clicked.
        /// </summary>
        private void OnOkClick(object sender, RoutedEventArgs e) {
            // Copies the collection as it is when OK is clicked, so later changes to m_Formats do
            // not reach the snapshot.
            m_SelectedFormats = new List<BroadcasterInfo>(m_Formats);
            Close();
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        public void InitializeComponent() {

            global::System.Uri resourceLocater = new System.Uri("/DocuFreezer;component/stubs/datetimeformatselector.xaml", System.UriKind.Relative);

            global::System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        /// <summary>
        /// Connect
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target) {
            switch (connectionId) {
                case 1:
                    this.List_grd = ((System.Windows.Controls.DataGrid)(target));
                    return;
                case 2:
                    this.Ok_btn = ((System.Windows.Controls.Button)(target));
                    return;
            }
            this._contentLoaded = true;
        }

        private void OnCancelClick(object sender, RoutedEventArgs e) {            // Closes with DialogResult set to false
            Close();
        }

        /// <summary>
        /// Represents one date time format
        /// </summary>
        public class BroadcasterInfo {
            
            private string m_Name;
            
            private string m_Value;
            
            /// <summary>
            /// Gets or sets Name
            /// </summary>
            public string Name {
                get {
                    return m_Name;
                }
                set {
                    m_Name = value;
                }
            }
            
            /// <summary>
            /// Gets or sets Value
            /// </summary>
            public string Value {
                get {
                    return m_Value;
                }
                set {
                    m_Value = value;
                }
            }
        }
    }
}
