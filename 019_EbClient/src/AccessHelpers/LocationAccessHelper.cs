using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;
using Eb.Client.Objects;
using WSGSharp;

namespace Eb.Client.AccessHelpers
    {
    /// <summary>
    /// Contains convenience methods for accessing the Location.
    /// </summary>
    public class LocationAccessHelper
        {
        /// <summary>
        /// WSG Client
        /// </summary>
        private readonly WSGClient m_wsgClient;

        /// <summary>
        /// Constructs new Access helper to work on location entitites
        /// </summary>
        /// <param name="wsgClient">WSG Client</param>
        public LocationAccessHelper (WSGClient wsgClient)
            {
            m_wsgClient = wsgClient;
            m_wsgClient.RegisterType(typeof(Location), "Location");
            }

        /// <summary>
        /// Get instances of the Location class according to the given parameters.
        /// </summary>
        /// <param name="predicate">Predicate to determine whether entities should be returned.
        /// Corresponds to ECSQL where-clause. Use x for the iterator variable name.
        /// e.g. x => x.Name == "MyName"</param>
        /// <param name="orderbyExpression">Orderby expression that determines in which order the resulting entities
        /// should be returned. Corresponds to ECSQL order-by clause. Use x for the iterator variable name.
        /// e.g. x => x.OrderByDescending(y => y.Name)</param>
        /// <param name="skipCount">Amount of entities that should be skipped.</param>
        /// <param name="topCount">Amount of entities that should be returned.</param>
        /// <returns>A collection of Location objects.</returns>
        public async Task<IEnumerable<Location>> GetAsync (Expression<System.Func<Location, bool>> predicate = null, Expression<System.Func<IEnumerable<Location>, IOrderedEnumerable<Location>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0)
            {
            return await m_wsgClient.GetAsync<Location>(null, predicate, null, orderbyExpression, skipCount, topCount).ConfigureAwait(false);
            }

        /// <summary>
        /// Get instances of the Location class according to the given parameters.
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
        /// <returns>A collection of Location objects.</returns>
        public async Task<IEnumerable<Location>> GetAsync (Expression<System.Func<Location, object>> propertyAccessExpression, Expression<System.Func<Location, bool>> predicate = null, Expression<System.Func<IEnumerable<Location>, IOrderedEnumerable<Location>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0)
            {
            return await m_wsgClient.GetAsync<Location>(null, predicate, propertyAccessExpression, orderbyExpression, skipCount, topCount).ConfigureAwait(false);
            }
        }
    }
