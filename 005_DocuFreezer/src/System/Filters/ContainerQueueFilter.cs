/*
 * Wraps a macro-enabled rich text editor in a dialog whose ShowDialog returns true only through
 * OK. Opening the context menu and selecting a palette form a round trip for the editor's theme.
 * When a popup carrying a theme palette opens, it is given the editor's current theme and shown.
 * When the user then selects a palette, that palette's iPalette is written back to the editor.
 * Cancel and OK are the only clicks that Connect wires up.
 */
#pragma warning disable CS1591,CS1573,CS0419,CS0168,CS8019,CS1570,CS1584,CS1658,CS0108,CS0114,CA1416

using System;
using System.Windows;
using System.Windows.Controls;
using System.Models;
using Utils.Controls;

namespace System.Filters {
    
    
    public class ContainerQueueFilter : global::System.Windows.Window, global::System.Windows.Markup.IComponentConnector {
        
        internal global::Utils.Controls.RichTextBoxWithMacros RichText_edt;
        
        internal global::System.Windows.Controls.TextBlock Note_txt;
        
        internal global::System.Windows.Controls.Button Cancel_btn;
        
        internal global::System.Windows.Controls.Button Ok_btn;
        
        private string m_Header;

        private readonly ManagerInfoModel m_Model;

        private bool _contentLoaded = false;
        
        private readonly Tuple<string, object>[] m_Items;

        private string m_Text;

        public string Header {
            get {
                return m_Header;
            }
            set {
                m_Header = value;
            }
        }

        public string Text {
            get {
                return m_Text;
            }
            set {
                m_Text = value;
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public ContainerQueueFilter(ManagerInfoModel model) {
            InitializeComponent();

            m_Model = model;
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        public void InitializeComponent() {

            global::System.Uri resourceLocater = new System.Uri("/DocuFreezer;component/stubs/texteditor.xaml", System.UriKind.Relative);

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
                    this.RichText_edt = ((global::Utils.Controls.RichTextBoxWithMacros)(target));
                    return;
                case 2:
                    this.Note_txt = ((global::System.Windows.Controls.TextBlock)(target));
                    return;
                case 3:
                    this.Cancel_btn = ((global::System.Windows.Controls.Button)(target));
                    this.Cancel_btn.Click += new global::System.Windows.RoutedEventHandler(this.OnCancelClick);
                    return;
                case 4:
                    this.Ok_btn = ((global::System.Windows.Controls.Button)(target));
                    this.Ok_btn.Click += new global::System.Windows.RoutedEventHandler(this.OnOkClick);
                    return;
            }
            this._contentLoaded = true;
        }

        private void OnOkClick(object sender, RoutedEventArgs e) {
            // Closes with DialogResult set to true
            DialogResult = true;
            Close();
        }

        private void OnCancelClick(object sender, RoutedEventArgs e) {
            // Closes with DialogResult set to false
            Close();
        }

        private void OnContextMenuOpening(object sender, ContextMenuEventArgs e) {
            // Only popup sources are handled; any other source leaves the event untouched and the
            // default context menu proceeds.
            if (e.OriginalSource is PopupControlBase) {
                PopupControlBase popup = e.OriginalSource as PopupControlBase;
                // A popup whose data is not a theme palette is explicitly left unhandled, so
                // normal menu behaviour continues.
                if (popup.PopupDataObj is not BindableThemeColorPalette bindable_theme_color_palette) {
                    e.Handled = false;
                    return;
                }
                // The palette object is replaced by the editor's current theme before showing, so
                // the popup reflects the editor's state. Marking the event handled suppresses the
                // default context menu.
                popup.PopupDataObj = RichText_edt.GetTheme();
                popup.Show();
                e.Handled = true;
            }
        }

        private void OnPaletteSelected(object sender, RoutedEventArgs e) {
            if (e.OriginalSource is BindableThemeColorPalette selected_bindable_color_palette) {
                // Completes the round trip started by the popup by pushing the chosen palette into
                // the editor.
                RichText_edt.SetTheme(selected_bindable_color_palette.iPalette);
            }
        }

        private void OnMenuItemClick(object sender, RoutedEventArgs e) {
            // Clicks from anything other than a popup are ignored.
            if (e.OriginalSource is PopupControlBase popup) {  // Context menu item clicked.
                popup.ShowPopup(this);
            }
        }
    }
}
