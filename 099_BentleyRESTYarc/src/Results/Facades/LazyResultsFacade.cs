/*
 * Presents a result sequence whose producing function runs only when the sequence is first
 * enumerated. The Lazy wrapper caches the produced sequence, so later enumerations reuse it
 * instead of calling the function again.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.REST.Yarc.Results.Facades
{
    internal class LazyResultsFacade<TResult> : IEnumerable<TResult> where TResult : IRepositoryEntity
    {
        public Lazy<IEnumerable<TResult>> RealList { get; }

        public LazyResultsFacade(Func<IEnumerable<TResult>> initFunc)
        {
            RealList = new Lazy<IEnumerable<TResult>>(initFunc);
        }

        public IEnumerator<TResult> GetEnumerator()
        {
            return RealList.Value.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return RealList.Value.GetEnumerator();
        }
    }
}
