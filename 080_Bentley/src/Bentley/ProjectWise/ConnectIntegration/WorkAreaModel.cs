/*
 * Holds a work area's GUID, its datasource and two nullable Connect project ids: the current one
 * and the last committed one. Each id setter stores the value and raises PropertyChanged with that
 * property's name only when the value really changes. IsModified reports whether the two ids
 * differ. Subscribers attach through a synchronized event, and raise_PropertyChanged invokes
 * whatever handlers are attached at that moment.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;


namespace Bentley.ProjectWise.ConnectIntegration
{
    class WorkAreaModel : IWorkArea
    {
        private Guid m_guid;

        private IDatasource m_datasource;

        /// <summary>
        /// Current project id, which IsModified compares with the committed one below.
        /// </summary>
        private Guid? m_connectProjectId;

        private Guid? m_connectProjectId_committed;

        /// <summary>
        /// Get <see cref="IDatasource"/> the work area belongs to.
        /// </summary>
        public virtual IDatasource Datasource
        {
            get { return this.m_datasource; }
        }

        /// <summary>
        /// Gets the work area GUID.
        /// </summary>
        public virtual Guid Guid
        {
            get { return this.m_guid; }
        }

        /// <summary>
        /// Connect Project ID for the workarea
        /// </summary>
        public virtual Guid? ConnectProjectId
        {
            get { return this.m_connectProjectId; }
            set
            {
                // Nullable Equals treats two nulls as equal, so setting null over null, or the
                // same GUID again, raises no event.
                if (false == this.m_connectProjectId.Equals(value))
                {
                    this.m_connectProjectId = value;
                    this.raise_PropertyChanged(this, new PropertyChangedEventArgs("ConnectProjectId"));
                }
            }
        }

        /// <summary>
        /// Gets committed Connect Project ID for the work area.
        /// </summary>
        public virtual Guid? ConnectProjectId_Committed
        {
            get { return this.m_connectProjectId_committed; }

            set
            {
                if (false == this.m_connectProjectId_committed.Equals(value))
                {
                    this.m_connectProjectId_committed = value;
                    this.raise_PropertyChanged(this, new PropertyChangedEventArgs("ConnectProjectId_Committed"));
                }
            }
        }

        /// <summary>
        /// Add and remove are synchronized on the instance, so concurrent subscriptions don't lose
        /// handlers while Delegate.Combine and Delegate.Remove rebuild the list.
        /// </summary>
        private PropertyChangedEventHandler m_propertyChanged; public virtual event PropertyChangedEventHandler PropertyChanged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                m_propertyChanged = (System.ComponentModel.PropertyChangedEventHandler)System.Delegate.Combine(m_propertyChanged, value);
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                m_propertyChanged = (System.ComponentModel.PropertyChangedEventHandler)System.Delegate.Remove(m_propertyChanged, value);
            }
        }

        protected virtual void raise_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Copying the handler to a local first means a handler removed on another thread after
            // the null check can't turn the call into a null dereference.
            System.ComponentModel.PropertyChangedEventHandler handler = m_propertyChanged;
            if (handler != null)
            {
                handler(sender, e);
            }
        }

        /// <summary>
        /// Check if the work area has been modified.
        /// </summary>
        public virtual bool IsModified()
        {
            // Example: committed null and current set to a GUID gives true; once the committed id
            // is set to the same GUID, it gives false.
            return (this.ConnectProjectId_Committed.Equals(this.ConnectProjectId) == false);
        }

        /// <summary>
        /// Construct new work area object.
        /// </summary>
        /// <param name="guid"> Work area GUID. </param>
        private WorkAreaModel(Guid guid)
        {
            // Only the GUID is set here; both project ids start null, so a new model reports no
            // modification.
            this.m_guid = guid;
        }
    }
}
