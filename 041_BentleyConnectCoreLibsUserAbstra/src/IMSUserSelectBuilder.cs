/*
 * Gathers IMSUser property names from chained Select lambdas into the Selects list, and each
 * Select call returns the same builder.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;

namespace Bentley.ConnectCoreLibs.User.Abstractions;

public class IMSUserSelectBuilder {
    public IMSUserSelectBuilder Select<TPropertyType>(Expression<Func<IMSUser, TPropertyType>> selectExpression) {
        // Only a plain member access body works here, and any other body makes the cast throw
        // InvalidCastException.
        var selectProp = ((MemberExpression) selectExpression.Body).Member.Name;
        Selects.Add(selectProp);

        return this;
    }

    public List<string> Selects { get; } = new();
}
