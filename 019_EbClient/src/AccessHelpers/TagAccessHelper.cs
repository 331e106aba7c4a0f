using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading.Tasks;
using Eb.Client.Objects;
using WSGSharp;

namespace Eb.Client.AccessHelpers
    {
    /// <summary>
    /// Contains convenience methods for accessing the Tag.
    /// </summary>
    public class TagAccessHelper
        {
        /// <summary>
        /// WSG Client
        /// </summary>
        private readonly WSGClient m_wsgClient;

        /// <summary>
        /// Constructs new Access helper to work on tag entitites
        /// </summary>
        /// <param name="wsgClient">WSG Client</param>
        public TagAccessHelper (WSGClient wsgClient)
            {
            m_wsgClient = wsgClient;
            m_wsgClient.RegisterType(typeof(Tag), "Tag");
            }

        /// <summary>
        /// Get instances of the Tag class according to the given parameters.
        /// </summary>
        /// <param name="predicate">Predicate to determine whether entities should be returned.
        /// Corresponds to ECSQL where-clause. Use x for the iterator variable name.
        /// e.g. x => x.Name == "MyName"</param>
        /// <param name="orderbyExpression">Orderby expression that determines in which order the resulting entities
        /// should be returned. Corresponds to ECSQL order-by clause. Use x for the iterator variable name.
        /// e.g. x => x.OrderByDescending(y => y.Name)</param>
        /// <param name="skipCount">Amount of entities that should be skipped.</param>
        /// <param name="topCount">Amount of entities that should be returned.</param>
        /// <returns>A collection of Tag objects.</returns>
        public async Task<IEnumerable<Tag>> GetAsync (Expression<System.Func<Tag, bool>> predicate = null, Expression<System.Func<IEnumerable<Tag>, IOrderedEnumerable<Tag>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0)
            {
            return await m_wsgClient.GetAsync<Tag>(null, predicate, null, orderbyExpression, skipCount, topCount).ConfigureAwait(false);
            }

        /// <summary>
        /// Get instances of the Tag class according to the given parameters.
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
        /// <returns>A collection of Tag objects.</returns>
        public async Task<IEnumerable<Tag>> GetAsync (Expression<System.Func<Tag, object>> propertyAccessExpression, Expression<System.Func<Tag, bool>> predicate = null, Expression<System.Func<IEnumerable<Tag>, IOrderedEnumerable<Tag>>> orderbyExpression = null, uint skipCount = 0, uint topCount = 0)
            {
            return await m_wsgClient.GetAsync<Tag>(null, predicate, propertyAccessExpression, orderbyExpression, skipCount, topCount).ConfigureAwait(false);
            }
        }
    }
