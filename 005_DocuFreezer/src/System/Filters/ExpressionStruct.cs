/*
 * A ComboBox subclass whose constructor loads its markup through InitializeComponent, and whose
 * StartMock does nothing.
 */
using System.Windows.Controls;

namespace System.Filters
{
    public partial class ExpressionStruct : System.Windows.Controls.ComboBox
    {
        private bool _ConfigurationStruct;

        public ExpressionStruct()
        {
            InitializeComponent();
        }

        public void StartMock()
        {
        }
    }
}
