/*
 * Collects property selections as lambda expressions, one chained Select call at a time.
 */
using System;
using System.Linq.Expressions;

namespace Bentley.REST.Yarc.Interfaces
{
	public interface ISelectGroup<TSourceType>
	{
		ISelectGroup<TSourceType> Select<TPropertyType>(Expression<Func<TSourceType, TPropertyType>> selectExpression);
	}
}
