using System;
using System.Collections.Generic;
using System.Linq.Expressions;

namespace WSGSharp
{
    /// <summary>
    /// Collects instances and the properties of each that a request sends.
    /// </summary>
    public interface IExpressionBuilder<T>
    {
        void Add(T input, Expression<Func<T, object>> propertyAccessExpression);

        void Add<TExprBld>(T input, Expression<Func<T, TExprBld>> accessExpression, IExpressionBuilder<TExprBld> expressionBuilder);

        void Add<TChld>(T parentInput, TChld childInput, Expression<Func<T, TChld>> childAccessExpression, Expression<Func<TChld, object>> childInputExpression);
    }

    internal interface IExpressionBuilderInternal<T>
    {
        IEnumerable<KeyValuePair<T, TreeBuilder>> Data { get; }
    }
}
