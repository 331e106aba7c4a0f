/*
 * Collects errors per handler id so they can be handed to the page later. Each id maps to a list
 * of ErrorForJs that grows with every AddError call under that id, and ClearErrors drops the whole
 * list. A null id makes every AddError overload return without recording anything.
 */
using System;
using System.Collections.Generic;
using ProjectWise;
using Bentley.Deliverables.Common.Exceptions;

namespace Bentley.Deliverables.WebUI.ErrorHandling
{
    /// <summary>
    /// NOTE: Errors are expected to be removed/retried after invoking JavaScript event handler
    /// (and/or invoking ErrorStore.ClearError) as ErrorStore is storing object refference 
    /// pointing to objects across WebAPIs.
    /// </summary>
    class ErrorStore
    {
        public ErrorStore()
        {
            Errors = new Dictionary<string,ICollection<ErrorForJs>>();
        }

        public IDictionary<string, ICollection<ErrorForJs>> Errors { get; }

        /// <summary>
        /// Records each inner exception separately under the same id. Because x is typed Exception,
        /// the Exception overload is picked for every inner exception, so each one gets ErrorId 0
        /// and ErrorType.Unknown.
        /// </summary>
        public void AddError(string id, AggregateException ex)
        {
            if (id == null)
                return;
            foreach (var x in ex.InnerExceptions)
                AddError(id, x);
        }

        public void AddError(string id, ManagedPwException ex)
        {
            if (id == null)
                return;
            // The first error for an id creates its list; later errors append to it, so duplicates
            // accumulate.
            if (Errors.TryGetValue(id, out var err) )
                err.Add(new ErrorForJs(ex));
            else
                Errors.Add(id, new List<ErrorForJs>(){new ErrorForJs(ex)});
        }

        public void AddError(string id, PwException ex)
        {
            if (id == null)
                return;
            if (Errors.TryGetValue(id, out var err))
                err.Add(new ErrorForJs(ex));
            else
                Errors.Add(id, new List<ErrorForJs>() { new ErrorForJs(ex) });
        }

        public void AddError(string id, Exception ex)
        {
            if (id == null)
                return;
            if (Errors.TryGetValue(id, out var err))
                err.Add(new ErrorForJs(ex));
            else
                Errors.Add(id, new List<ErrorForJs>() { new ErrorForJs(ex) });
        }

        /// <summary>
        /// Removes every error stored under the id; an unknown id is a no-op. A null id is not
        /// checked here, and the dictionary throws ArgumentNullException for it.
        /// </summary>
        public void ClearErrors(string id)
        {
            if (Errors.ContainsKey(id))
                Errors.Remove(id);
        }
    }
}
