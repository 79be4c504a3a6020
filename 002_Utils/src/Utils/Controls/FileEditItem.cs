/*
 * Holds an editable string value with an optional default and a shared path-macro function. It
 * raises change notifications when the value changes, marks values that differ from the default in
 * bold, and writes the value to the ini file as a string.
 */
using System;
using System.Windows;

namespace Utils.Controls
{
    public class FileEditItem : ItemBase
    {
        private string _value;

        public string Value
        {
            get { return _value; }
            set
            {
                // Assigning the same string again raises no notification.
                if (_value != value)
                {
                    _value = value;
                    // An empty property name signals that all properties changed, so bindings
                    // re-read DisplayValue, IsDefault and FontWeight as well as Value.
                    OnPropertyChanged("");
                }
            }
        }

        public string DefaultValue { get; set; }

        public Func<string, string> ExpandPathMacros { get; set; }

        public override string DisplayValue { get { return Value; } }

        public override bool IsDefault
        {
            get { return DefaultValue == null || Value == DefaultValue; }
        }

        public FontWeight FontWeight
        {
            // Bold marks a value that differs from a set default. The setter does nothing, so a
            // binding that writes here leaves the item unchanged.
            get { return IsDefault ? FontWeights.Normal : FontWeights.Bold; }
            set
            {
            }
        }

        public override void SaveToIni(IniFile ini)
        {
            ini.SetString(Section, Name, Value);
        }

        public override ItemBase Clone()
        {
            var item = new FileEditItem();
            item.Assign(this);
            return item;
        }

        protected override void Assign(ItemBase rhs)
        {
            base.Assign(rhs);
            var item = rhs as FileEditItem;
            if (item != null)
            {
                Value = item.Value;
                DefaultValue = item.DefaultValue;
                // The clone receives the same macro delegate instance as the source.
                ExpandPathMacros = item.ExpandPathMacros;
            }
        }
    }
}
