using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;
using Eb.Client.Objects;
using WSGSharp;

namespace Eb.Client.AccessHelpers
    {
    /// <summary>
    /// Contains convenience methods for accessing the ContractItem.
    /// </summary>
    public class ContractItemAccessHelper
        {
        /// <summary>
        /// WSG Client
        /// </summary>
        private readonly WSGClient m_wsgClient;

        /// <summary>
        /// Constructs new Access helper to work on contract item entitites
        /// </summary>
        /// <param name="wsgClient">WSG Client</param>
        public ContractItemAccessHelper (WSGClient wsgClient)
            {
            m_wsgClient = wsgClient;
            m_wsgClient.RegisterType(typeof(ContractItem), "ContractItem");
            }

        /// <summary>
        /// Get instances of the ContractItem class according to the given parameters.
        /// </summary>
        /// <param name="predicate">Predicate to determine whether entities should be returned.
        /// Corresponds to ECSQL where-clause. Use x for the iterator variable name.
        /// e.g. x => x.Name == "MyName"</param>
        /// <param name="orderbyExpression">Orderby expression that determines in which order the resulting entities
        /// should be returned. Corresponds to ECSQL order-by clause. Use x for the iterator variable name.
        /// e.g. x => x.OrderByDescending(y => y.Name)</param>
        /// <param name="skipCount">Amount of entities that should be skipped.</param>
        /// <param name="topCount">Amount of entities that should be returned.</param>
        /// <returns>A collection of ContractItem objects.</returns>
        public async Task<IEnumerable<ContractItem>> GetAsync (Expression<System.Func<ContractItem, bool>> predicate = null, Expression<System.Func<IEnumerable<ContractItem>, IOrderedEnumerable<ContractItem>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0)
            {
            return await m_wsgClient.GetAsync<ContractItem>(null, predicate, null, orderbyExpression, skipCount, topCount).ConfigureAwait(false);
            }

        /// <summary>
        /// Get instances of the ContractItem class according to the given parameters.
        /// </summary>
        /// <param name="propertyAccessExpression">Specifies the properties of instances that should be returned.
        /// If none are specified, all properties of the instances are requested and returned.</param>
        /// <param name="predicate">Predicate to determine whether entities should be returned.
        /// Corresponds to ECSQL where-clause. Use x for the iterator variable name.
        /// e.g. x => x.Name == "MyName"</param>
        /// <param name="orderbyExpression">Orderby expression that determines in which order the resulting entities
        /// should be returned. Corresponds to ECSQL order-by clause. Use x for the iterator variable name.
        /// e.g. x => x.OrderByDescending(y => y.Name)</param>
        /// <param name="skipCount">Amount of entities that should be skipped.</param>
        /// <param name="topCount">Amount of entities that should be returned.</param>
        /// <returns>A collection of ContractItem objects.</returns>
        public async Task<IEnumerable<ContractItem>> GetAsync (Expression<System.Func<ContractItem, object>> propertyAccessExpression, Expression<System.Func<ContractItem, bool>> predicate = null, Expression<System.Func<IEnumerable<ContractItem>, IOrderedEnumerable<ContractItem>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0)
            {
            return await m_wsgClient.GetAsync<ContractItem>(null, predicate, propertyAccessExpression, orderbyExpression, skipCount, topCount).ConfigureAwait(false);
            }
        }
    }
