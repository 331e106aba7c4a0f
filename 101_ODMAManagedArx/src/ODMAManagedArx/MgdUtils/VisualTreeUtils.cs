using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ODMAManagedArx.MgdUtils
{
    public static class VisualTreeUtils
    {
        /// <summary>
        /// Special extension method for System.Windows.DependencyObject which returns a collection of child visuals based on Uid property of UIElements inside them.
        /// Intended purpose is searching for a specific control with known Uid.
        /// </summary>
        /// <typeparam name="T">A target object implementing System.Windows.FrameworkElement</typeparam>
        /// <param name="parent">Parent to search from</param>
        /// <param name="uid">Uid property of children objects</param>
        /// <returns>Returns a collection of derived visual objects</returns>
        public static T GetControlChild<T>(this DependencyObject parent, string uid)
        where T : FrameworkElement
        {
            var visualCollection = new List<T>();
            parent.GetVisualChildCollection(visualCollection);
            return visualCollection.FirstOrDefault(itm => itm.Uid == uid);
        }

        public static List<T> GetVisualChildCollection<T>(this DependencyObject parent) 
            where T : Visual
        {
            var visualCollection = new List<T>();
            parent.GetVisualChildCollection(visualCollection);
            return visualCollection;
        }

        /// <summary>
        /// Recursive method which crawl listed graphical (objects inheriting System.Windows.Media.Visual) and composite objects (System.Windows.Media.Visual type or its derivative descendants) 
        /// looking for graphical objects of a given type
        /// </summary>
        /// <typeparam name="T">A type of graphical visual object to collect: System.Windows.Media.Visual type or its derivative</typeparam>
        /// <param name="parent">A reference to System.Windows.Media.Visual instance to query</param>
        /// <param name="visualCollection">A System.Collections.Generic.List(T) collection of requested type elements</param>
        public static void GetVisualChildCollection<T>(this DependencyObject parent, List<T> visualCollection)
            where T : Visual
        {
            DependencyObject child;
            //fill the visual collectiondepending on rootElement
            int childrenCount = VisualTreeHelper.GetChildrenCount(parent);

            for (int i = 0; i < childrenCount; i++)
            {
                child = VisualTreeHelper.GetChild(parent, i);

                if (child is T)
                {
                    //adding the child that is the right type
                    visualCollection.Add(child as T);
                }
                if (child != null)
                {
                    //Dig more levels down looking for requested elements
                    child.GetVisualChildCollection<T>(visualCollection);
                }
            }
        }

        public static T GetChildOfType<T>(this DependencyObject depObj) where T: DependencyObject
        {
            if (depObj == null)
                return null;

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
            {
                var child = VisualTreeHelper.GetChild(depObj, i);

                var result = (child as T) ?? GetChildOfType<T>(child);
                if (result != null)
                    return result;
            }
            return null;
        }

        public static T FindParent<T>(DependencyObject child) where T : DependencyObject
        {
            //get parent item
            DependencyObject parentObject = VisualTreeHelper.GetParent(child);

            //we've reached the end of the tree
            if (parentObject == null)
                return null;

            //check if the parent matches the type we're looking for
            if (parentObject is T parent)
            {
                return parent;
            }
            else
            {
                //use recursion to proceed with next level
                return VisualTreeUtils.FindParent<T>(parentObject);
            }
        }

    }
}
