/*
 * Event data: block ids plus two flags; these default to null and false.
 */
using System;
using System.Collections;
namespace DmWpfControls
{
    public class SelectBlocksEventArgs : EventArgs
    {
        public ArrayList blockIds;
        public bool needClearSelection;
        public bool selectOnlyCircular;
    }
}
