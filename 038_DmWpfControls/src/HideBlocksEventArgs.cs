/*
 * Event data: a public ArrayList of block ids, which stays null until assigned.
 */
using System;
using System.Collections;
namespace DmWpfControls
{
    public class HideBlocksEventArgs : EventArgs
    {
        public ArrayList blockIds;
        public bool needClearHidden;
    }
}
