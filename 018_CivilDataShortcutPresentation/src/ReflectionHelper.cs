/*
 * Reflection helpers that read and write non-public members of other objects, find types by name
 * across loaded assemblies, search the WPF visual tree by Uid and rearrange a control's
 * routed-event handlers. The handler helpers read WPF's internal EventHandlersStore. Existing
 * handlers are then either re-added around new ones (SubscribeRoutedEvent) or kept for replay
 * through Execute (OverloadRoutedEvent). CreateChildText and RemoveChildText swap a text box for a
 * label at index 0 of its StackPanel and back again.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;

namespace CivilDataShortcut.Presentation
{
  public class ReflectionHelper
  {
    /// <summary>
    /// Reads only non-public instance fields of the object's runtime type; InvokeMember throws when
    /// the name is not found.
    /// </summary>
    protected static internal object GetField(object obj, string fieldName)
    {
      return obj.GetType().InvokeMember(
          fieldName,
          BindingFlags.Instance | BindingFlags.GetField | BindingFlags.NonPublic,
          null,
          obj,
          new object[] { });
    }

    protected static internal object GetStaticField(Type type, string fieldName)
    {
      return type.InvokeMember(
          fieldName,
          BindingFlags.Static | BindingFlags.GetField | BindingFlags.NonPublic,
          null,
          null,
          new object[] { });
    }

    /// <summary>
    /// FlattenHierarchy lets this reach public static fields declared on base classes, such as the
    /// ClickEvent a Button inherits from ButtonBase.
    /// </summary>
    protected static internal object GetPublicStaticField(Type type, string fieldName)
    {
      return type.InvokeMember(
            fieldName,
            BindingFlags.GetField | BindingFlags.Static | BindingFlags.Public | BindingFlags.FlattenHierarchy,
            null,
            null,
            new object[] { });
    }

    protected static internal object SetField(object obj, string fieldName, object value)
    {
      return obj.GetType().InvokeMember(fieldName,
          BindingFlags.SetField | BindingFlags.NonPublic | BindingFlags.Instance,
          null,
          obj,
          new object[] { value });
    }

    /// <summary>
    /// Public properties only. GetProperty returns null for an unknown name, and pi.GetValue then
    /// throws.
    /// </summary>
    protected static internal object GetProperty(object obj, string propertyName)
    {
      PropertyInfo pi = obj.GetType().GetProperty(propertyName);
      return pi.GetValue(obj, null);
    }

    protected static internal void SetProperty(object obj, string propertyName, object value)
    {
      PropertyInfo pi = obj.GetType().GetProperty(propertyName);
      pi.SetValue(obj, value, null);
    }


    /// <summary>
    /// Tries the exact name first, then takes the first type in GetTypes order whose full name
    /// starts with typeName. So "A.B" can match "A.BC".
    /// </summary>
    public static Type FindType(string typeName, Assembly assembly)
    {

      Type exact = assembly.GetType(typeName);
      if (exact != null)
      {
        return exact;
      }

      foreach (Type t in assembly.GetTypes())
      {
        if (t.FullName.StartsWith(typeName))
        {
          return t;
        }
      }
      return null;
    }

    /// <summary>
    /// Searches only assemblies whose full name starts with assemblyName.
    /// </summary>
    public static Type FindType(string typeName, string assemblyName)
    {
      foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
      {
        if(assembly.FullName.StartsWith(assemblyName))
        {
          Type t = FindType(typeName, assembly);
          if (t != null)
          {
            return t;
          }
        }
      }
      return null;
    }

    public static Type FindType(string typeName)
    {
      foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
      {
          Type t = FindType(typeName, assembly);
          if (t != null)
          {
            return t;
          }
      }
      return null;
    }


    public static void SuscribeEventHandler(object obj, string eventName, Delegate handler)
    {
      EventInfo eInfo = obj.GetType().GetEvent(eventName);

      eInfo.AddEventHandler(obj, handler);
    }

    /// <summary>
    /// Depth-first search of visual children, where the first match in pre-order wins. Children
    /// that are not UIElements are skipped together with their subtrees.
    /// </summary>
    public static UIElement FindChild(UIElement parent, string Uid)
    {
      int count = VisualTreeHelper.GetChildrenCount(parent);
      for (int i = 0; i < count; i++)
      {
        UIElement child = VisualTreeHelper.GetChild(parent, i) as UIElement;

        if (child != null)
        {
          if (child.Uid == Uid)
          {
            return child;
          }

          UIElement result = FindChild(child, Uid);

          if (result != null)
          {
            return result;
          }
        }
      }

      return null;
    }


    /// <summary>The handlers of the control's routed event; none while the control has no handler store yet.</summary>
    static RoutedEventHandlerInfo[] GetRoutedEventHandlers(object control, object fieldInfoEvent)
    {
      PropertyInfo piHandlerStore = control.GetType().GetProperty("EventHandlersStore", BindingFlags.Instance | BindingFlags.NonPublic);
      object HandlerStore = piHandlerStore.GetValue(control, null);
      if (HandlerStore == null)
      {
        return new RoutedEventHandlerInfo[0];
      }

      MethodInfo MethodGetRoutedEventHandlers = HandlerStore.GetType().GetMethod("GetRoutedEventHandlers", BindingFlags.Instance | BindingFlags.Public);
      // The ?? fallback returns an empty array when the store holds no handlers for this event.
      return (RoutedEventHandlerInfo[])MethodGetRoutedEventHandlers.Invoke(HandlerStore, new object[] { fieldInfoEvent }) ?? new RoutedEventHandlerInfo[0];
    }

    /// <summary>
    /// Afterwards beforeHandler runs first, then the existing handlers in their old order, then
    /// afterHandler.
    /// </summary>
    public static void SubscribeRoutedEvent(object control, string eventName, Delegate beforeHandler, Delegate afterHandler)
    {
      EventInfo eInfo = control.GetType().GetEvent(eventName);

      // The routed event is found through its public static field, so "Click" looks up
      // "ClickEvent".
      string eventFieldName = eventName + "Event";

      object fieldInfoEvent = GetPublicStaticField(control.GetType(), eventFieldName);

      RoutedEventHandlerInfo[] routedEventHandlers = GetRoutedEventHandlers(control, fieldInfoEvent);

      // Get the EventHandlersStore instance which holds event handlers for the control.
      // Use the GetRoutedEventHandlers method on the EventHandlersStore instance 
      // to get the event handlers for the routed event.

      // Remove all event handlers from the control
      foreach(var handler in  routedEventHandlers)
      {
        eInfo.RemoveEventHandler(control, handler.Handler);
      }

      // add our handler
      eInfo.AddEventHandler(control, beforeHandler);

      // then add back the removed handlers
      foreach (var handler in routedEventHandlers)
      {
        eInfo.AddEventHandler(control, handler.Handler);
      }
      eInfo.AddEventHandler(control, afterHandler);

    }

    /// <summary>
    /// Unlike SubscribeRoutedEvent, this does not re-add the removed handlers. They are only
    /// returned, for the caller to replay with Execute.
    /// </summary>
    public static RoutedEventHandlerInfo[] OverloadRoutedEvent(object control, string eventName, Delegate handler)
    {
      EventInfo eInfo = control.GetType().GetEvent(eventName);
      string eventFieldName = eventName + "Event";
      object fieldInfoEvent = GetPublicStaticField(control.GetType(), eventFieldName);

      RoutedEventHandlerInfo[] routedEventHandlers = GetRoutedEventHandlers(control, fieldInfoEvent);

      // Get the EventHandlersStore instance which holds event handlers for the control.
      // Use the GetRoutedEventHandlers method on the EventHandlersStore instance 
      // to get the event handlers for the routed event.

      // Remove all event handlers from the control
      foreach(var handles in routedEventHandlers)
      {
        eInfo.RemoveEventHandler(control, handles.Handler);
      }

      // add our handler
      eInfo.AddEventHandler(control, handler);

      return routedEventHandlers;
    
    }


    /// <summary>
    /// Calls each saved handler, in order, through RoutedEventHandlerInfo's non-public
    /// InvokeHandler; an empty array does nothing.
    /// </summary>
    public static void Execute(RoutedEventHandlerInfo[] handlers, object sender, RoutedEventArgs e)
    {
        foreach (RoutedEventHandlerInfo handler in handlers)
        {
          Type type = handler.GetType();
          MethodInfo method = type.GetMethod("InvokeHandler", BindingFlags.NonPublic | BindingFlags.Instance);
          method.Invoke(handler, new object[] { sender, e });
        }
    }

    /// <summary>
    /// The host must have at least one child, or Children[0] throws. If a TextBlock is already at
    /// index 0, only its text and tooltip change, so repeated calls don't stack labels. Otherwise a
    /// new label goes in front: a box 200 wide gives a label 192 wide, plus 4 margin on each side.
    /// </summary>
    public static void CreateChildText(StackPanel host, TextBox originalTextBox, string stringToDisplay)
    {

      if (host.Children[0] is TextBlock)
      {
        ((TextBlock)host.Children[0]).Text = stringToDisplay;
        ((TextBlock)host.Children[0]).ToolTip = stringToDisplay;
      }
      else
      {
        TextBlock child = new TextBlock();
        child.Width = originalTextBox.Width - 8;
        child.Text = stringToDisplay;
        child.Margin = new Thickness(4);
        child.ToolTip = stringToDisplay;
        originalTextBox.Visibility = Visibility.Collapsed;
        host.Children.Insert(0, child);
        host.UpdateLayout();
      }
    }

    /// <summary>
    /// Removes the label only when one is at index 0, but always shows the text box again.
    /// </summary>
    public static void RemoveChildText(StackPanel host, TextBox originalTextBox)
    {

      if (host.Children[0] is TextBlock)
      {
        host.Children.RemoveAt(0);
      }
      originalTextBox.Visibility = Visibility.Visible;
      host.UpdateLayout();
    }
    
  }
}
