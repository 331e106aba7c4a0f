/*
 * Extension helpers for a WPF visual tree: collecting descendants of a type, finding one by Uid or
 * by type, and walking up to an ancestor.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace PwdiProjectPresentation
{
	public static class VisualTreeUtils
	{
		public static T GetControlChild<T>(this DependencyObject parent, string uid)
			where T : FrameworkElement
		{
			var visualCollection = new List<T>();
			GetVisualChildCollection(parent, visualCollection);
			// Only the collected matches are compared, so a T nested inside another T is never
			// checked; the result is null when no Uid matches.
			return visualCollection.FirstOrDefault(itm => itm.Uid == uid);
		}

		public static List<T> GetVisualChildCollection<T>(this DependencyObject parent)
			where T : Visual
		{
			var visualCollection = new List<T>();
			GetVisualChildCollection(parent, visualCollection);
			return visualCollection;
		}

		/// <summary>
		/// Walks depth-first; a child that matches T is added but not searched further, so matches
		/// nested inside another match are not collected.
		/// </summary>
		public static void GetVisualChildCollection<T>(this DependencyObject parent, List<T> visualCollection)
			where T : Visual
		{
			var count = VisualTreeHelper.GetChildrenCount(parent);
			for (var i = 0; i < count; i++)
			{
				var visualChild = (DependencyObject)VisualTreeHelper.GetChild(parent, i);
				if (visualChild is T)
				{
					visualCollection.Add(visualChild as T);
				}
				else if (visualChild != null)
				{
					GetVisualChildCollection(visualChild, visualCollection);
				}
			}
		}

		public static T GetChildOfType<T>(this DependencyObject depObj)
		   where T : DependencyObject
		{
			if (depObj == null) return null;

			for (var i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
			{
				var child = VisualTreeHelper.GetChild(depObj, i);

				// Returns the first match in depth-first order, checking each child before
				// descending into it.
				var result = (child as T) ?? GetChildOfType<T>(child);
				if (result != null)
				{
					return result;
				}
			}

			return null;
		}

		public static T FindParent<T>(DependencyObject child) where T : DependencyObject
		{
			if (child == null)
			{
				return null;
			}

			// Starts from the parent, so the child itself is never returned; the result is null
			// once the root is passed.
			var parentObject = VisualTreeHelper.GetParent(child);
			if (parentObject as T != null)
			{
				return (T)parentObject;
			}

			return FindParent<T>(parentObject);
		}
	}
}
