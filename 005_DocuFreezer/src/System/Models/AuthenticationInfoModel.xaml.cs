/*
 * A WPF window that only loads its XAML layout on construction. The state object passed to the
 * constructor is not kept.
 */
using System.Runtime.CompilerServices;
using System.Windows;

namespace System.Models
{
	public partial class AuthenticationInfoModel : Window
	{

		private bool _TagIssuer;

		[MethodImpl(MethodImplOptions.NoInlining)]
        public AuthenticationInfoModel(States.InvocationIssuerState info)
		{
			InitializeComponent();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void TestQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        private void CollectQueue(object sender, System.Windows.RoutedEventArgs e)
		{
		}
    }
}
