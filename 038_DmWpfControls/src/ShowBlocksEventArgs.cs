/*
 * Event data carrying only an ArrayList of block ids, null unless set.
 */
using System;
using System.Collections;
namespace DmWpfControls
{
    public class ShowBlocksEventArgs : EventArgs
    {
        public ArrayList blockIds;
    }
}
