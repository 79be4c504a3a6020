using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;

namespace Utils.Controls
{
	/// <summary>
	/// A text editor for templates with macros: its plain text is the Text property (two-way),
	/// macros go in at the caret, and its context menu starts with Cut, Copy and Paste.
	/// </summary>
	public class RichTextBoxWithMacros : RichTextBox
	{
		public static readonly DependencyProperty TextProperty = DependencyProperty.Register(nameof(Text), typeof(string), typeof(RichTextBoxWithMacros),
			new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RichTextBoxWithMacros)d).ShowText((string)e.NewValue)));

		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		bool updating;

		public RichTextBoxWithMacros()
		{
			AcceptsReturn = true;
			ContextMenu = new ContextMenu();
			ContextMenu.Items.Add(new MenuItem { Command = ApplicationCommands.Cut });
			ContextMenu.Items.Add(new MenuItem { Command = ApplicationCommands.Copy });
			ContextMenu.Items.Add(new MenuItem { Command = ApplicationCommands.Paste });
			ContextMenu.Items.Add(new Separator());
			TextChanged += (s, e) =>
			{
				if (updating) return;
				updating = true;
				Text = new TextRange(Document.ContentStart, Document.ContentEnd).Text.TrimEnd('\r', '\n');
				updating = false;
			};
		}

		void ShowText(string text)
		{
			if (updating) return;
			updating = true;
			Document.Blocks.Clear();
			Document.Blocks.Add(new Paragraph(new Run(text ?? "")));
			updating = false;
		}

		/// <summary>Puts the macro in place of the selection (or at the caret) and moves the caret after it.</summary>
		public void InsertMacroAtSelectionOrCaretPosition(string macro)
		{
			Selection.Text = macro ?? "";
			CaretPosition = Selection.End;
			Focus();
		}
	}
}
