/*
 * Event data carrying a reloaded project document along with its named objects keyed by Guid.
 */
using PwdiProject;
using System;
using System.Collections.Generic;

namespace SolriLia
{
    public class ProjectReloadedEventArgs : EventArgs
    {
        public ProjectDocument ProjectDocument { get; set; }
        public Dictionary<Guid, NamedObject> Objects { get; set; }
    }
}
