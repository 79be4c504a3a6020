/*
 * Abstract base for content panels hosted by a CustomDialogPickerComboBox. Subclasses supply a
 * title and UpdateData. Calls made through Do_UpdateData are dropped between BeforeOpenModalDialog
 * and AfterCloseModalDialog. AfterCloseModalDialog reopens the parent's popup before re-enabling
 * updates.
 */
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media;



namespace Utils.Controls
{
    public abstract class CustomDialogPickerBase : UserControl
    {
        public enum ActualData
        {
            Save = 0,
            Restore = 1,
            GetFromControls = 2,
        }



        /// <summary>
        /// The hosting picker, used by AfterCloseModalDialog to reopen its popup; may be null.
        /// </summary>
        public CustomDialogPickerComboBox parent;
        public Grid parentGrid;
        public object userData;



        public abstract string Title { get; }
        public abstract void UpdateData(ActualData ad);
        public virtual FontWeight TitleFontWeight { get { return FontWeights.Normal; } }
        public virtual Brush TitleColor { get { return null; } }
        public virtual void Get(IniFile ini, string section, string entryNamePrefix = "") { }
        public virtual void Set(IniFile ini, string section, string entryNamePrefix = "") { }
        public virtual void OnOk() { }
        public virtual void OnCancel() { }



        #region things for internal usage only

        private bool enableUpdateData = true;

        /// <summary>
        /// Entry point for UpdateData; calls are ignored while a modal dialog opened by the panel
        /// is showing.
        /// </summary>
        internal void Do_UpdateData(ActualData ad)
        {
            if (enableUpdateData == true)
            {
                UpdateData(ad);
            }
        }

        protected virtual void BeforeOpenModalDialog()
        {
            enableUpdateData = false;
        }
        protected virtual void AfterCloseModalDialog()
        {
            parent?.FastPopupOpen();
            enableUpdateData = true;
        }
        #endregion



        /// <summary>
        /// Moves the panel into grid row 0 and detaches it from any previous grid first, since an
        /// element can have only one parent.
        /// </summary>
        public void AddToGrid(Grid grid)
        {
            parentGrid?.Children.Remove(this);
            grid.Children.Add(this);
            Grid.SetRow(this, 0);
            parentGrid = grid;
        }
    }
}
