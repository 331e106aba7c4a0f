/*
 * Windows Forms helpers: a disposable scope that makes a window transparent and then restores it,
 * recursive walks over a control tree, and a reflection-based swap of an event's handlers, which
 * returns null when the control's private event storage isn't found.
 */
using System;
using ProjectWise.Integrations.Common.Utils;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace ProjectPlugin.Utils
{
    /// <summary>
    /// Calls MakeTransparent on construction and MakeVisible on Dispose, so a using block restores
    /// the window even if its body throws.
    /// </summary>
    public class WindowHider: IDisposable
    {
        IntPtr _hWnd;
        public WindowHider( IntPtr hWnd)
        {
            _hWnd = hWnd;
            Win32.MakeTransparent( _hWnd );
        }

        public void Dispose()
        {
            Win32.MakeVisible( _hWnd );
        }
    }

    public static class WinFormsExt
    {
        static void WriteIdent( int len )
        {
            for( int i =0; i< len; i++ );
        }

        public static void WriteChildren( this Control c, int level )
        {
            WriteIdent( level );
            foreach( Control child in c.Controls )
                child.WriteChildren( level + 1 );
        }

        /// <summary>
        /// Walks the tree depth-first; Dictionary.Add throws if two matching controls share a name.
        /// </summary>
        public static void CollectChildren( this Control c, List<string> ids, ref Dictionary<string, Control> children)
        {
            if( ids.Contains( c.Name ))
                children.Add( c.Name, c );
            foreach( Control child in c.Controls )
                child.CollectChildren( ids, ref children );
        }

        public static EventHandler OverloadEvent( this Control c, string eventName, EventHandler newHandelr )
        {
            var propInfo = c.GetType().GetProperty( "Events",
                System.Reflection.BindingFlags.NonPublic |
                System.Reflection.BindingFlags.Static |
                System.Reflection.BindingFlags.Instance );
            if( null == propInfo )
                return null;

            var eventHandlerList = propInfo.GetValue( c, new object[0] ) as System.ComponentModel.EventHandlerList;

            // The key field is looked up on Control itself, so "Click" gives "EventClick".
            var eventObject = typeof(Control).GetField( "Event" + eventName,
                    System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static );
            if( null == eventObject )
                return null;

            var key = eventObject.GetValue( c );
            if( null == eventHandlerList )
                return null;

            EventHandler existinEventhandler = eventHandlerList[ key ] as EventHandler;

            // The stored delegate may combine several subscribers; removing it drops them all, and
            // returning it lets the caller restore or chain them.
            eventHandlerList.RemoveHandler( key, existinEventhandler );
            eventHandlerList.AddHandler( key, newHandelr );

            return existinEventhandler;
        }
    }
}
