namespace ProjectWise
{
    /// <summary>
    /// Helper class for the datasource
    /// </summary>
    public static class DatasourceExtension
    {
        /// <summary>
        /// Provides an easier way to connect to a datasource by providing default values for
        /// passwordToken and schema
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="datasource">The datasource name, can include the server</param>
        /// <param name="user">The user name</param>
        /// <param name="passwordOrToken">The user’s password, or a login token previously obtained by the GetTokenFromPassword method</param>
        /// <param name="schema">Specifies a schema name when a datasource uses multiple schemas</param>
        public static void Login(this Datasource ds, string datasource, string user, string passwordOrToken, string schema = null)
        {
            // just call the actual function with the same name
            ds.Login(datasource, user, passwordOrToken, schema);
        }
    }
}
