/*
 * Selectable list option that pairs a fixed display name and value with change-notifying
 * IsSelected and IsEnabled flags and an optional sort key. Its ordering puts options that have a
 * sort key first, ordered by that key, and then options without one, ordered by ordinal display
 * name.
 */
using System;
using System.ComponentModel;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class OptionViewModel<TValue> : INotifyPropertyChanged, IComparable<OptionViewModel<TValue>>, IOptionViewModel
    {
        /// <summary>
        /// int.MinValue means "no sort key", so an option given exactly this value as its key sorts
        /// as if unkeyed.
        /// </summary>
        private const int UnsetSortValue = int.MinValue;
        private readonly string m_displayName;
        private bool m_isSelected;
        private readonly int m_sortValue;
        private readonly TValue m_value;
        private bool m_isEnabled;

        /// <summary>
        /// Options built this way are enabled, have no sort key and so order by display name.
        /// </summary>
        public OptionViewModel(string displayName, TValue value)
            : this(displayName, value, UnsetSortValue, true)
        {
        }

        public OptionViewModel(string displayName, TValue value, int sortValue, bool isEnabled = true)
        {
            m_displayName = displayName;
            m_value = value;
            m_sortValue = sortValue;
            m_isEnabled = isEnabled;
        }

        public string DisplayName
        {
            get { return m_displayName; }
        }
        public bool IsSelected
        {
            get { return m_isSelected; }
            set
            {
                // Notifies only on an actual change, so setting the same value raises no event.
                if (value == m_isSelected)
                    return;
                m_isSelected = value;
                OnPropertyChanged("IsSelected");
            }
        }

        public bool IsEnabled
        {
            get { return m_isEnabled; }
            set
            {
                if (value == m_isEnabled)
                    return;
                m_isEnabled = value;
                OnPropertyChanged("IsEnabled");
            }
        }

        public int SortValue
        {
            get { return m_sortValue; }
        }

        /// <summary>
        /// Internal, so only this assembly reads the underlying value.
        /// </summary>
        internal TValue GetValue()
        {
            return m_value;
        }

        public int CompareTo(OptionViewModel<TValue> other)
        {
            // A null other counts as sorting after this option.
            if (other == null)
            {
                return -1;
            }

            if (SortValue == UnsetSortValue && other.SortValue == UnsetSortValue)
            {
                return String.Compare(DisplayName, other.DisplayName, StringComparison.Ordinal);
            }

            if (SortValue != UnsetSortValue && other.SortValue != UnsetSortValue)
            {
                return SortValue.CompareTo(other.SortValue);
            }

            // Mixed case: the keyed option comes first, e.g. keys 5 and unset give -1 from the
            // keyed side and 1 from the unset side.
            if (SortValue != UnsetSortValue && other.SortValue == UnsetSortValue)
            {
                return -1;
            }
            else
            {
                return 1;
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
