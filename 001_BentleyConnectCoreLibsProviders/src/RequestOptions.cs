/*
 * Carries optional query shaping and an execution policy that BaseProvider applies to a Yarc
 * operation before running it.
 */
using System.Collections.Generic;
using Bentley.REST.Yarc.Interfaces;
using Polly;
using System;


namespace Bentley.ConnectCoreLibs.Providers
{
    public class RequestOptions<TEntity> where TEntity : IWsgRepositoryEntity, new()
    {
        public int Skip { get; set; } = 0;

        /// <summary>
        /// Top stays at -1 unless set; BaseProvider applies Top and Skip only when they are above
        /// zero.
        /// </summary>
        public int Top { get; set; } = -1;

        public Action<ISelectGroup<TEntity>> SelectGroup { get; set; }

        public string DataFilter;

        public Dictionary<string, string> ExtendedRequestOptions { get; set; }

        public string OrderBy { get; set; }

        public Func<PolicyBuilder<IExecutionResult<TEntity>>, AsyncPolicy<IExecutionResult<TEntity>>>
            PolicyConfiguration { get; set; }
    }
}
