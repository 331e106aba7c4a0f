/*
 * Describes one wizard page: its header, the UserControl that shows it, an optional actor the
 * wizard window calls, and the flags behind the navigation buttons and the header colour.
 * AllowBack, AllowNext and IsPassed notify only when their value actually changes; the other
 * properties never notify.
 */
using ProjectWise.Integrations.Common.Utils;
using System.Windows.Media;
using System.Windows.Controls;

namespace PwdiProjectPresentation.Controls
{
    public class WizPageVm: PropertyObservable
    {
        public string PageHeader { get; set; }

        public UserControl ContentControl { get; set; }

        public PropertyObservable PageContentVm
        {
            get
            {
                // Reads and writes the ContentControl's DataContext, so ContentControl must be set
                // first. A DataContext that is not a PropertyObservable reads back as null.
                return ContentControl.DataContext as PropertyObservable;
            }
            set
            {
                ContentControl.DataContext = value;
            }
        }

        public IWizPageActor PageActor { get; set; }

        public bool AllowFinish { get; set; }

        bool _allowBack = false;

        public bool AllowBack 
        {
            get { return _allowBack; }
            set
            {
                if (_allowBack == value)
                    return;
                _allowBack = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AllowBack));
            }
        }

        bool _allowNext = false;

        public bool AllowNext 
        {
            get { return _allowNext; }
            set
            {
                if (_allowNext == value)
                    return;
                _allowNext = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => AllowNext));
            }
        }

        bool _IsPassed = false;

        public bool IsPassed 
        {
            get { return _IsPassed; }
            set
            {
                if (_IsPassed == value)
                    return;
                _IsPassed = value;
                // Raises the change for ItemHeaderBack, the brush computed from this flag, so
                // bound headers repaint.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemHeaderBack));
            }
        }

        public Brush ItemHeaderBack
        {
            get
            {
                // Builds a new brush on each read, one fixed colour for passed pages and another
                // for the rest.
                return IsPassed ? 
                    new SolidColorBrush(Color.FromRgb(0xcb, 0xe2, 0xf4)) : new SolidColorBrush(Color.FromRgb(0xea, 0xea, 0xea));
            } 
        }

    }
}
