using System.Linq;
using System.Collections.Generic;

namespace ProjectWise
{
    public static class SqlExtension
    {
        /// <summary>
        /// A friendlier version of the "Select" method, which retrieves the requested field values of any data objects
        /// that are found in the datasource by "Select" statement. Field values will be returned in an array of "SQLQuery.Properties"
        /// where the values may be accessed via the 'Values' member.
        /// Attention:This method will not return any more than 1000 data objects at once. To get the rest of the results use "Next" method and check
        /// the value retured by the previous method to see if datasource contains additional objects</summary>
        /// <param name="sql">
        /// The static class this method extends</param>
        /// <param name="statement">
        /// The "Select" statement to execute. This statement may contain "?" as placeholders 
        /// in order to avoid the hassles of SQL escapes when the statement is provided inside the "script" 
        /// while also sending the query variables within the "Binding".</param>
        /// <param name="binding">
        /// Use "Binding" to assign a placeholder to a variable value.This method is used when there's need to dynamically set placeholder value for an SQL statement</param>
        /// <returns>
        /// An array of SQLQuery.Properties.</returns>
        public static SqlQuery.Properties[] Select(this SQL sql, string statement, IEnumerable<SQL.Binding> binding = null)
        {
            return sql.Select(statement, binding);

        }
    }
}
