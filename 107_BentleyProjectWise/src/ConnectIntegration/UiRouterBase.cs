/*
 * Holds the content control that routed views are shown in, along with a set of objects whose
 * lifetime ends with the router. Derived routers add objects to Disposables as they create them.
 * Dispose disposes all of them, and DisposeOf ends a single one early.
 */
using Bentley.ProjectWise.Logging.Managed;
using System;
using System.Collections.Generic;
using System.Windows.Controls;

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// Base class for routing and disposing controls.
    /// </summary>
    class UiRouterBase : IDisposable
    {
        // +===============+===============+===============+===============+===============+=======
        #region Construction and disposal

        public UiRouterBase(ContentControl rootControl)
        {
            // A null root is logged and rejected, so RootControl is never null afterwards.
            if (rootControl == null)
            {
                Log.Error<UiRouterBase>(@"pwise.aawindms.ConnectIntegration.Ui", this, @"Invalid parameter 'rootControl' passed to function.");
                throw new ArgumentNullException(@"rootControl");
            }
            RootControl = rootControl;
            Disposables = new HashSet<IDisposable>();
        }

        public virtual void Dispose()
        {
            foreach (var disposable in Disposables)
                disposable.Dispose();

            // Clearing the set turns a second Dispose call into a no-op instead of disposing the
            // same objects again.
            Disposables.Clear();
        }

        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Protected

        protected HashSet<IDisposable> Disposables { get; private set; }

        protected void DisposeOf(IDisposable disposable)
        {
            disposable.Dispose();
            // Removing the object keeps a later Dispose from disposing it a second time. An object
            // that is not in the set is still disposed.
            Disposables.Remove(disposable);
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Properties

        public ContentControl RootControl { get; private set; }

        #endregion
        // +===============+===============+===============+===============+===============+=======
    }
}
