/*
 * One selectable colour entry: Color and Brush are plain values, while IsSelected calls
 * OnPropertyChanged only when its value actually changes.
 */
using ProjectWise.Integrations.Common.Utils;
using System.Linq.Expressions;
using System.Windows.Media;

namespace ProjectWise.Integrations.Common.UI
{
    public class ColorVm : PropertyObservable
    {

        private bool _isSelected;

        public Color Color { get; set; }
        public Brush Brush { get; set; }
        public bool IsSelected
        {
            get => _isSelected;
            set
            {
                if (value == _isSelected) return;
                _isSelected = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsSelected));
            }
        }
    }
}
