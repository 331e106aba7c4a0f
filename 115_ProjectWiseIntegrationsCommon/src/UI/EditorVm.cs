/*
 * A view model holds a drawing editor's current colour and its three exclusive tool modes. Setting
 * CurrentColor marks the matching entry in AvailableColors as selected, clears the others and
 * rebuilds CurrentBrush. Switching one mode on switches the other two off and raises notifications
 * for all three, so every bound toggle refreshes. Setting a mode to false through its setter
 * leaves the flag set and only raises that mode's notification, so a mode ends only when another
 * mode is switched on.
 */
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows.Media;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectWise.Integrations.Common.UI
{
    public class EditorVm : PropertyObservable
    {
        private Color _currentColor;
        private Brush _currentBrush;
        private bool _isDrawing;
        private bool _isErasing;
        private bool _isTexting;

        /// <summary>
        /// Must be set before CurrentColor is first changed, because the setter walks this list.
        /// </summary>
        public List<ColorVm> AvailableColors { get; set; }

        public Color CurrentColor
        {
            get => _currentColor;
            set
            {
                // Assigning the value already held does nothing, so the brush stays null until a
                // colour different from the field's initial value is set.
                if (value == _currentColor) return;
                _currentColor = value;
                // Entries equal to the new colour keep their state here; if no entry matches,
                // every entry ends up cleared.
                AvailableColors.Where(vm => vm.Color != value).ToList().ForEach(vm => vm.IsSelected = false);
                var item = AvailableColors.FirstOrDefault(vm => vm.Color == value);
                if (item != null) item.IsSelected = true;
                // CurrentBrush has no setter, so this is the only place it changes, which is why a
                // second notification follows.
                _currentBrush = new SolidColorBrush(_currentColor);
                OnPropertyChanged(PropertySupport.ExtractPropertyName<Color>(() => CurrentColor));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<Brush>(() => CurrentBrush));
            }
        }

        public Brush CurrentBrush
        {
            get => _currentBrush;
        }

        public bool IsDrawing
        {
            get => _isDrawing;
            set
            {
                if (value == _isDrawing)
                {
                    return;
                }
                // Example: with IsDrawing true, a binding sets it to false; _isDrawing stays true,
                // and the notification makes the binding read true back.
                if (!value)
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsDrawing));
                    return;
                }
                _isDrawing = value;
                // Example: with IsErasing true, setting IsDrawing to true clears erasing and
                // texting, and all three modes are notified.
                if (_isDrawing)
                {
                    _isErasing = false;
                    _isTexting = false;
                }
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsDrawing));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsErasing));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsTexting));
            }
        }

        /// <summary>
        /// Same pattern as IsDrawing: only switching on changes state.
        /// </summary>
        public bool IsErasing
        {
            get => _isErasing;
            set
            {
                if (value == _isErasing)
                {
                    return;
                }
                if (!value)
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsErasing));
                    return;
                }
                _isErasing = value;
                if (_isErasing)
                {
                    _isDrawing = false;
                    _isTexting = false;
                }
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsDrawing));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsErasing));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsTexting));
            }
        }

        /// <summary>
        /// Same pattern as IsDrawing: only switching on changes state.
        /// </summary>
        public bool IsTexting
        {
            get => _isTexting; 
            set
            {
                if (value == _isTexting)
                {
                    return;
                }
                if (!value)
                {
                    OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsTexting));
                    return;
                }
                _isTexting = value;
                if (_isTexting)
                {
                    _isDrawing = false;
                    _isErasing = false;
                }
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsDrawing));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsErasing));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsTexting));
            }
        }
    }
}
