/*
 * Describes one link as a plain data object. It holds a numeric id, a display name, a file system
 * path, an ODMA id, two PW paths, a parent link, an auto-resolved flag and a Revit ElementId. The
 * constructor fills every field except the flag, which starts false. Clone copies the whole
 * object. CompareTo orders links by name, and ToString returns the name, so sorted lists and
 * controls show links by name.
 */
using System;
using Autodesk.Revit.DB;

namespace PWRevitIntegr
{
    /// <summary>
    /// The MarshalAs attributes on the fields declare I4, BStr and U1 layouts for interop
    /// marshaling. They do not change how the fields behave in managed code.
    /// </summary>
    public class Link : ICloneable, IComparable
    {
        #region Fields

        /// <summary>
        /// Link Id
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)]
        private Int32 m_id;

        /// <summary>
        /// Link Name.
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        private string m_name;

        /// <summary>
        /// Link file system path.
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        private string m_pathFilesystem;

        /// <summary>
        /// Link ODMA Id.
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        private string m_odmaId;

        /// <summary>
        /// Link ODMA path.
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        private string m_pathPW;

        /// <summary>
        /// Link moniker path
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        private string m_pathPWMoniker;

        /// <summary>
        /// Link parent
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
        private string m_parentLink;

        /// <summary>
        /// Link is auto resolved
        /// </summary>
        [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        private bool m_isAutoResolved;

        /// <summary>
        /// Revit element Id
        /// </summary>
        private ElementId m_ElementID;

        #endregion // Fields

        #region Properties

        /// <summary>
        /// Link Id
        /// </summary>
        public Int32 Id
        {
            get { return m_id; }
            set { m_id = value; }
        }

        /// <summary>
        /// Link name
        /// </summary>
        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        /// <summary>
        /// Link file system path
        /// </summary>
        public string PathFilesystem
        {
            get { return m_pathFilesystem; }
            set { m_pathFilesystem = value; }
        }

        /// <summary>
        /// Link ODMA Id
        /// </summary>
        public string OdmaId
        {
            get { return m_odmaId; }
            set { m_odmaId = value; }
        }

        /// <summary>
        /// Link path
        /// </summary>
        public string PathPW
        {
            get { return m_pathPW; }
            set { m_pathPW = value; }
        }

        /// <summary>
        /// Link parent path
        /// </summary>
        public string ParentLink
        {
            get { return m_parentLink; }
            set { m_parentLink = value; }
        }

        /// <summary>
        /// Link moniker path
        /// </summary>
        public string PathPWMoniker
        {
            get { return m_pathPWMoniker; }
            set { m_pathPWMoniker = value; }
        }

        /// <summary>
        /// The constructor has no argument for this flag and always sets it to false, so only this
        /// setter can make it true.
        /// </summary>
        public bool IsAutoResolved
        {
            get { return m_isAutoResolved; }
            set { m_isAutoResolved = value; }
        }

        public ElementId ElementID
        {
            get { return m_ElementID; }
            set { m_ElementID = value; }
        }

        #endregion // Properties

        /// <summary>
        /// MemberwiseClone already copies every field shallowly, so the assignments that follow
        /// store the same references again. Strings are immutable, so the clone's string fields
        /// stay independent in effect. The clone and the original do refer to the same ElementId
        /// object.
        /// </summary>
        public virtual object Clone()
        {
            Link lnkResult = (Link)this.MemberwiseClone();
            lnkResult.m_pathFilesystem = this.m_pathFilesystem;
            lnkResult.m_odmaId = this.m_odmaId;
            lnkResult.m_pathPW = this.m_pathPW;
            lnkResult.m_pathPWMoniker = this.m_pathPWMoniker;
            lnkResult.m_parentLink = this.m_parentLink;
            lnkResult.m_ElementID = this.m_ElementID;
            return lnkResult;
        }

        /// <summary>
        /// No argument is checked, so any of the strings or the ElementId may be null. A null name
        /// later makes ToString return null.
        /// </summary>
        public Link(Int32 id, string name, 
            string pathFilesystem, 
            string odmaId, 
            string pathPW, 
            string pathPWMoniker,
            string parentLink,
            ElementId pElementID)
        {
            m_id = id;
            m_name = name;
            m_pathFilesystem = pathFilesystem;
            m_odmaId = odmaId;
            m_pathPW = pathPW;
            m_pathPWMoniker = pathPWMoniker;
            m_parentLink = parentLink;
            m_isAutoResolved = false;

            m_ElementID = pElementID;
        }

        #region IComparable methods

        /// <summary>
        /// Returns 1 when the other object is null, is not exactly a Link, or has a null name.
        /// Otherwise it compares the two names.
        /// </summary>
        public virtual int CompareTo(object @object)
        {
            // this is greater
            if (null == @object)
                return 1;

            // this is greater
            if (typeof(Link) != @object.GetType())
                return 1;

            string sRight = ((Link)@object).m_name as string;

            // no names
            if (null == sRight)
                return 1;

            // string.Compare with no options uses the current culture and is case-sensitive. For
            // example, names "Arch" and "Struct" give a negative result, so "Arch" sorts first. If
            // this link's name is null and the other's is not, the result is negative.
            return string.Compare(m_name, sRight);
        }
        #endregion // IComparable implementation

        /// <summary>
        /// Returns the name unchanged, which is null when no name was given.
        /// </summary>
        public override string ToString()
        {
            return m_name;
        }
    }
}
