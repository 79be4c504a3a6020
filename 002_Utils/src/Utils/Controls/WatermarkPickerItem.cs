/*
 * Wraps a Tp_PrintTextWatermark as an editable list item. Init copies the watermark's fields and
 * font attributes into flat properties, turning the two uint colours into SolidColorBrush values.
 * SaveToIni copies the edited properties back into that same watermark object and then writes it
 * to the ini file. Init must run first, because SaveToIni dereferences ptw and both brushes. Clone
 * builds a new item and fills it through Assign.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shell;
using Microsoft.Win32;
using FontFamily = System.Windows.Media.FontFamily;
using TextDecorations = System.Windows.TextDecorations;
using Brushes = System.Windows.Media.Brushes;
using MessageBox = System.Windows.MessageBox;
using Utils;

namespace Utils.Controls {
	///<summary>Представление элементов ListViewItemStuff</summary>
	public class WatermarkPickerItem: Utils.Controls.ItemBase {
		/// <summary>
		/// The watermark this item edits; SaveToIni writes into this object itself, so every holder
		/// of the same reference sees the saved values.
		/// </summary>
		private TaskProcessor.Communicator.Tp_PrintTextWatermark ptw;
		// из ptw
		public string Text { get;  set; }
		public Utils.Position AlignX { get;	set; }
		public Utils.Position AlignY { get; set; }
		public int OffsetX { get; set; }
		public int OffsetY { get; set; }
		public int RotationAngle { get;	set; }
		public string Family { get; set; }
		public decimal Size { get; set; }
		public bool Bold { get;	set; }
		public bool Italic { get; set; }
		public bool Underline { get; set; }
		public bool IgnoreHardMarginsOnPage { get; set; }
		public System.Windows.Media.SolidColorBrush TextColor { get; set; }
		public System.Windows.Media.SolidColorBrush BackgroundColor { get; set; }

		public void Init(TaskProcessor.Communicator.Tp_PrintTextWatermark p_ptw) {
			this.ptw = p_ptw;
			Text = ptw.template;
			AlignX = ptw.horPos;
			AlignY = ptw.verPos;
			OffsetX = ptw.horOffset;
			OffsetY = ptw.verOffset;
			RotationAngle = ptw.rotationAngle;
			IgnoreHardMarginsOnPage = ptw.ignoreHardMarginsOnPage;
			Family = ptw.font.family;
			Size = ptw.font.size;
			Bold = ptw.font.IsBold;
			Italic = ptw.font.italic;
			Underline = ptw.font.underline;
			// Colours go through Func.ToColor here and come back through Func.ToUint in SaveToIni.
			TextColor = new SolidColorBrush(Func.ToColor(ptw.font.color));
			BackgroundColor = new SolidColorBrush(Func.ToColor(ptw.backgroundColor));
		}
		public override void SaveToIni(IniFile ini) {
			ptw.template = Text;
			ptw.horPos = AlignX;
			ptw.verPos = AlignY;
			ptw.horOffset = OffsetX;
			ptw.verOffset = OffsetY;
			ptw.rotationAngle = RotationAngle;
			ptw.ignoreHardMarginsOnPage = IgnoreHardMarginsOnPage;
			ptw.font.family = Family;
			ptw.font.size = Size;
			// Bold is read through IsBold and written through SetBold rather than through a plain
			// field like italic and underline.
			ptw.font.SetBold(Bold);
			ptw.font.italic = Italic;
			ptw.font.underline = Underline;
			ptw.font.color = Func.ToUint(TextColor.Color);
			ptw.backgroundColor = Func.ToUint(BackgroundColor.Color);

			// The item has no enabled property, so the flag is read again from the ini under this
			// item's Section and Name before Set rewrites every key; the Enabled value already in
			// the file is kept. Name also serves as the key prefix.
			ptw.enabled = ini.GetBool(Section, Name + "Enabled", false);
			ptw.Set(ini, Section, Name);
		}
		public override ItemBase Clone() {
			var item = new WatermarkPickerItem();
			item.Assign(this);
			return item;
		}
		/// <summary>
		/// Brushes and ptw are copied by reference, so a clone from Clone saves into the same watermark.
		/// </summary>
		protected override void Assign(Utils.Controls.ItemBase rhs) {
			base.Assign(rhs);
			// A rhs of another ItemBase type gets only the base fields copied; the watermark
			// fields keep their current values.
			var r = rhs as WatermarkPickerItem;
			if (r != null) {
				ptw = r.ptw;
				Text = r.Text;
				AlignX = r.AlignX;
				AlignY = r.AlignY;
				OffsetX = r.OffsetX;
				OffsetY = r.OffsetY;
				RotationAngle = r.RotationAngle;
				IgnoreHardMarginsOnPage = r.IgnoreHardMarginsOnPage;
				Family = r.Family;
				Size = r.Size;
				Bold = r.Bold;
				Italic = r.Italic;
				Underline = r.Underline;
				TextColor = r.TextColor;
				BackgroundColor = r.BackgroundColor;
			}
		}
	}//class
}
