using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Utils.Controls
{
	/// <summary>
	/// A password box whose button shows the password as plain text while it is down. Text and
	/// Password are the same value; TextChanged is raised on each change of it.
	/// </summary>
	public partial class PasswordEdit : UserControl
	{
		bool syncing;

		public static readonly DependencyProperty TextProperty = DependencyProperty.Register(nameof(Text), typeof(string), typeof(PasswordEdit),
			new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((PasswordEdit)d).OnTextChanged()));
		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value ?? ""); }
		}

		public string Password
		{
			get { return Text; }
			set { Text = value; }
		}

		public static readonly RoutedEvent TextChangedEvent = TextBoxBase.TextChangedEvent.AddOwner(typeof(PasswordEdit));
		public event TextChangedEventHandler TextChanged
		{
			add { AddHandler(TextChangedEvent, value); }
			remove { RemoveHandler(TextChangedEvent, value); }
		}

		public PasswordEdit()
		{
			InitializeComponent();
		}

		void OnTextChanged()
		{
			if (!syncing)
			{
				syncing = true;
				if (Hidden_pwd.Password != Text) Hidden_pwd.Password = Text;
				if (Shown_edt.Text != Text) Shown_edt.Text = Text;
				syncing = false;
			}
			RaiseEvent(new TextChangedEventArgs(TextChangedEvent, UndoAction.None));
		}

		void Hidden_pwd_PasswordChanged(object sender, RoutedEventArgs e)
		{
			if (!syncing) Text = Hidden_pwd.Password;
		}

		void Shown_edt_TextChanged(object sender, TextChangedEventArgs e)
		{
			// The inner box's own event stops here; the control raises its own with the new Text.
			e.Handled = true;
			if (!syncing) Text = Shown_edt.Text;
		}

		void Show_btn_Changed(object sender, RoutedEventArgs e)
		{
			bool show = Show_btn.IsChecked == true;
			Shown_edt.Visibility = show ? Visibility.Visible : Visibility.Collapsed;
			Hidden_pwd.Visibility = show ? Visibility.Collapsed : Visibility.Visible;
			if (IsKeyboardFocusWithin) ActiveBox.Focus();
		}

		Control ActiveBox => Show_btn.IsChecked == true ? (Control)Shown_edt : Hidden_pwd;

		/// <summary>Focus given to the control goes on to the box that is shown.</summary>
		protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
		{
			base.OnGotKeyboardFocus(e);
			if (e.NewFocus == this)
				ActiveBox.Focus();
		}
	}
}
