/*
 * Asset groups zones, levels, locations and systems, and keeps each member's ParentAsset pointing
 * back at it. Members join through the Add overloads, which set that back-link. On save, only
 * references to the members are written. On load, FromXmlElement first reads those references, and
 * InitReferences then swaps them for objects from the Guid dictionary and restores the back-links.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml;

namespace PwdiProject
{
    public class Asset : NamedWithAttachments
    {
        /// <summary>
        /// The backing lists are exposed only as IEnumerable, so callers change membership through
        /// Add and Remove.
        /// </summary>
        [global::System.ComponentModel.Browsable(false)]
        List<Zone> _zones = null;

        [global::System.ComponentModel.Browsable(false)]
        List<Level> _levels = null;

        [global::System.ComponentModel.Browsable(false)]
        List<Location> _locations = null;

        [global::System.ComponentModel.Browsable(false)]
        List<System> _systems = null;

        /// <summary>
        /// Every list starts empty, including the inherited Attachments, so
        /// NamedWithAttachments.FromXmlElement finds a list and reads the saved attachments into
        /// it.
        /// </summary>
        public Asset()
        {
            _zones = new List<Zone>();
            _locations = new List<Location>();
            _levels = new List<Level>();
            _systems = new List<System>();
            Attachments = new List<Attachment>();
        }

        [global::System.ComponentModel.Browsable(false)]
        public IEnumerable<Zone> Zones { get { return _zones; } }
        [global::System.ComponentModel.Browsable(false)]
        public IEnumerable<Level> Levels { get { return _levels; } }
        [global::System.ComponentModel.Browsable(false)]
        public IEnumerable<Location> Locations { get { return _locations; } }
        [global::System.ComponentModel.Browsable(false)]
        public IEnumerable<System> Systems { get { return _systems; } }
        /// <summary>
        /// Add appends without checking for duplicates, so adding an item twice lists it twice.
        /// </summary>
        public void Add(Zone z) { _zones.Add(z); z.ParentAsset = this; }
        public void Add(Level l) { _levels.Add(l); l.ParentAsset = this; }
        public void Add(Location l) { _locations.Add(l); l.ParentAsset = this; }
        public void Add(System s) { _systems.Add(s); s.ParentAsset = this; }

        /// <summary>
        /// Remove drops only the list entry; the removed item's ParentAsset still refers to this
        /// asset.
        /// </summary>
        public void Remove(Zone z) { _zones.Remove(z); }
        public void Remove(Level l) { _levels.Remove(l); }
        public void Remove(Location l) { _locations.Remove(l); }
        public void Remove(System s) { _systems.Remove(s); }

        #region Read / Write XML
        /// <summary>
        /// The base call writes the name, description, id and attachments first; each member list
        /// is then appended by reference under its own element name.
        /// </summary>
        public override void ToXmlElement(XmlElement element)
        {
            base.ToXmlElement(element);
            if (Zones != null)
                SerialisationUtils.AppendCollectionAsRefs(element, _zones, "Zone");
            if (Locations != null)
                SerialisationUtils.AppendCollectionAsRefs(element, Locations, "Location");
            if (Levels != null)
                SerialisationUtils.AppendCollectionAsRefs(element, _levels, "Level");
            if (Systems != null)
                SerialisationUtils.AppendCollectionAsRefs(element, _systems, "System");
        }

        /// <summary>
        /// Each list is replaced by what the reference reader returns, so anything added before
        /// loading is discarded; the entries are resolved later in InitReferences.
        /// </summary>
        public override void FromXmlElement(XmlElement element)
        {
            base.FromXmlElement(element);
            _zones = SerialisationUtils.GetObjectRefs<Zone>(element, "Zone");
            _locations = SerialisationUtils.GetObjectRefs<Location>(element, "Location");
            _levels = SerialisationUtils.GetObjectRefs<Level>(element, "Level");
            _systems = SerialisationUtils.GetObjectRefs<System>(element, "System");
        }

        /// <summary>
        /// Loading does not go through Add, so after each list is rebuilt from the dictionary,
        /// every resolved member gets its ParentAsset set here.
        /// </summary>
        public override void InitReferences(Dictionary<Guid, NamedObject> objects)
        {
            base.InitReferences(objects);
            _zones = SerialisationUtils.InitReferences<Zone>(Zones, objects);
            _locations = SerialisationUtils.InitReferences<Location>(Locations, objects);
            _levels = SerialisationUtils.InitReferences<Level>(Levels, objects);
            _systems = SerialisationUtils.InitReferences<System>(Systems, objects);
            _zones.ForEach(s => s.ParentAsset = this);
            _locations.ForEach(s => s.ParentAsset = this);
            _levels.ForEach(s => s.ParentAsset = this);
            _systems.ForEach(s => s.ParentAsset = this);
        }
        #endregion
    }
}
