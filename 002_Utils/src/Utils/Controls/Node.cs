/*
 * Holds a title and a selection flag for one item and raises PropertyChanged with the property's
 * name whenever either value is set, so bound views can refresh.
 */
using System.ComponentModel;//for INotifyPropertyChanged

namespace Utils.Controls
{
    public class Node : INotifyPropertyChanged
    {
        private string _title;
        private bool _isSelected;

        public Node(string title)
        {
            // Assigning through the property raises PropertyChanged, but no handler can be
            // attached yet.
            Title = title;
        }

        public string Title
        {
            get { return _title; }
            set
            {
                // Notification fires even when the new value equals the old one.
                _title = value;
                NotifyPropertyChanged("Title");
            }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                _isSelected = value;
                NotifyPropertyChanged("IsSelected");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
