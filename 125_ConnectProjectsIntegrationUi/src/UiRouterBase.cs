/*
 * Base for classes that hold a root content control and a set of disposables they own. Subclasses
 * add objects to Disposables. DisposeOf releases one object early and drops it from the set, and
 * Dispose releases everything still held and then empties the set.
 */
using System;
using System.Collections.Generic;
using System.Windows.Controls;
using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui
{
    internal class UiRouterBase : IDisposable
    {
        /// <summary>
        /// A null root is logged and then rejected, so RootControl is never null afterwards.
        /// </summary>
        public UiRouterBase(ContentControl rootControl)
        {
            if (null == rootControl)
            {
                Logging.LogError(Logging.GetMyNameSpace(this), "Invalid parameter 'rootControl' passed to function.");
                throw new System.ArgumentNullException("rootControl");
            }
            this.RootControl = rootControl;
            this.Disposables = new HashSet<IDisposable>();
        }

        public ContentControl RootControl { get; private set; }

        protected HashSet<IDisposable> Disposables { get; private set; }
        protected void DisposeOf(IDisposable disposable)
        {
            disposable.Dispose();
            this.Disposables.Remove(disposable);
        }

        public virtual void Dispose()
        {
            foreach (var disposable in this.Disposables)
            {
                disposable.Dispose();
            }
            this.Disposables.Clear();
        }
    }
}
