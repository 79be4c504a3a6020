/*
 * Holds a time span setting with change notification. It shows the value in TimeSpan's default
 * text form and marks values that differ from a set default in bold. It stores the value in the
 * ini file as its tick count written as sixteen hex digits.
 */
using System;
using System.Windows;

namespace Utils.Controls
{
    public class TimeSpanItem : ItemBase
    {
        private TimeSpan _selectedTime;

        public TimeSpan SelectedTime {
            get { return _selectedTime; }
            set
            {
                if (_selectedTime != value)
                {
                    _selectedTime = value;
                    // An empty name notifies every property, so DisplayValue, IsDefault and
                    // FontWeight refresh along with the time.
                    OnPropertyChanged("");
                }
            }
        }

        public TimeSpan? DefaultTime { get; set; }

        public Visibility DaysVisibility { get; set; }

        public Visibility TimeVisibility { get; set; }

        /// <summary>
        /// The default format prints, for example, 1 day, 2 hours and 30 minutes as "1.02:30:00".
        /// </summary>
        public override string DisplayValue { get { return SelectedTime.ToString(); } }

        public override bool IsDefault
        {
            get { return DefaultTime == null || SelectedTime == DefaultTime; }
        }

        public FontWeight FontWeight
        {
            // The setter is empty, so writes from a binding have no effect.
            get { return IsDefault ? FontWeights.Normal : FontWeights.Bold; }
            set
            {
            }
        }

        public override void SaveToIni(IniFile ini)
        {
            // Ticks are 100-nanosecond units, so one second is saved as 0000000000989680, which is
            // ten million. Negative spans print in two's complement hex.
            ini.SetLong(Section, Name, SelectedTime.Ticks, format: "{0:X16}");
        }

        public override ItemBase Clone()
        {
            var item = new TimeSpanItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);
            var item = rhs as TimeSpanItem;
            if (item != null)
            {
                SelectedTime = item.SelectedTime;
                // The nullable default is copied as a value, and a null default stays null.
                DefaultTime = item.DefaultTime;
            }
        }
    }
}
