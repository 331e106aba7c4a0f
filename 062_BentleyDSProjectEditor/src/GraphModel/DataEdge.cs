/*
 * Represents a graph edge between two DataVertex nodes that carries display text, tooltip text and
 * three direction flags, and turns those flags into an arrow path string and a background brush.
 * When more than one flag is set, ToMaster wins over ToSource, and ToSource wins over ToProject.
 * The selection state is kept in _isSelected. Setting IsSelected raises PropertyChanged for
 * Thickness and BackGroundBrush, so bound views read those values again.
 */
using GraphX.Common.Models;
using System;
using System.ComponentModel;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Media;

namespace Bentley.DSProjectEditor.GraphModel
{
    public class DataEdge : EdgeBase<DataVertex>,INotifyPropertyChanged
    {
        bool _isSelected = false;

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// The event is copied to a local before the null check so that a handler removed between
        /// the check and the call cannot cause a null invocation.
        /// </summary>
        internal virtual void OnPropertyChanged(String propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }



        public DataEdge(DataVertex source, DataVertex target, double weight = 1) : base(source, target, weight)
        {
        }

        /// <summary>
        ///  For serialization
        /// </summary>
        public DataEdge()
            : base(null, null, 1)
        {
        }

        #region properties
        public RelationViewItem RelationViewItem { get; set; }
        public string Text { get; set; }
        public string ToolTipText { get; set; }

        /// <summary>
        /// Returns Text as it is, so an edge with no Text set yields null.
        /// </summary>
        public override string ToString()
        {
            return Text;
        }
        public bool ToSource { get; set; }
        public bool ToProject { get; set; }
        public bool ToMaster { get; set; }
        /// <summary>
        /// Returns geometry path markup chosen by the same flag order as the brush: ToMaster first,
        /// then ToSource, otherwise the closed fallback figure.
        /// </summary>
        public string Arrow
        {
            get
            {
                if (ToMaster)
                    return "M0,0.5 L1,1 1,0";
                else if (ToSource)
                    return "M -1,0 A 1,1 0 1 1 1,0 M -1,0 A 1,1 0 1 0 1,0";
                return "M0.5,0 L1,0.5 0.5,1 0,0.5z";
            }
        }

        /// <summary>
        /// For example, an edge with ToMaster and ToProject set that is selected gets Lime, because
        /// ToMaster is tested first. An edge with no flag gets Black whether it is selected or not.
        /// </summary>
        public Brush BackGroundBrush
        {
            get {
                if (this.ToMaster)
                    return _isSelected ? Brushes.Lime : Brushes.Aquamarine;
                else if (this.ToSource)
                    return _isSelected ? Brushes.Gray : Brushes.LightGray;
                else if (this.ToProject)
                    return _isSelected ? Brushes.SteelBlue : Brushes.PowderBlue;
                return Brushes.Black; 
            }
        }

        /// <summary>
        /// Thickness is 1 when not selected and 2 when selected.
        /// </summary>
        public double Thickness { get { return _isSelected ? 2 : 1; } }
        public double ArrowSize { get { return _isSelected ? 2 : 1; } }
        #endregion
        #region Helpers
        public bool IsSelected 
        { 
            get 
            {
                return _isSelected; 
            }
            set 
            {
                // The setter notifies even when the value is unchanged.
                _isSelected = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<double>(() => Thickness));
                OnPropertyChanged(PropertySupport.ExtractPropertyName<Brush>(() => BackGroundBrush));
            }
        }
        #endregion
    }
}
