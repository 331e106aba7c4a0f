/*
 * Records which SQL Server data source and catalog a failed context resolution used, so that
 * ToString can report them. Constructors that receive a connection string or a builder pass it to
 * ExtractConnectionDetails. That method fills DataSource and InitialCatalog, and leaves them null
 * when the input is missing or cannot be parsed. The other constructors never set these
 * properties.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when BtsContext cannot resolve using an ConnectionString or InitialCatalog.
    /// </summary>
    public class BtsContextResolveException : PWDMBaseException
    {
        /// <summary>
        /// Gets or sets the DataSource property.
        /// </summary>
        public string DataSource { get; private set; }

        /// <summary>
        /// Gets or sets the InitialCatalog property.
        /// </summary>
        public string InitialCatalog { get; private set; }

        /// <summary>
        /// Constructor.
        /// </summary>
        public BtsContextResolveException()
            : base()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public BtsContextResolveException(string message, DbConnectionStringBuilder connectionStringBuilder)
            : base(message)
        {
            // A SqlConnectionStringBuilder is read directly. Any other builder, or null, goes
            // through its connection string text, which is then reparsed as SQL Server syntax.
            if (connectionStringBuilder is SqlConnectionStringBuilder)
                ExtractConnectionDetails((SqlConnectionStringBuilder)connectionStringBuilder);
            else
                ExtractConnectionDetails(connectionStringBuilder?.ConnectionString);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public BtsContextResolveException(string message, string connectionString = null)
            : base(message)
        {
            ExtractConnectionDetails(connectionString);
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public BtsContextResolveException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        private void ExtractConnectionDetails(string connectionString)
        {
            // Null or empty input leaves both properties null.
            if (string.IsNullOrEmpty(connectionString))
                return;

            SqlConnectionStringBuilder sqlConnectionStringBuilder;

            try
            {
                sqlConnectionStringBuilder = new SqlConnectionStringBuilder(connectionString);
            }
            catch
            {
                // A string that the SqlConnectionStringBuilder constructor rejects is ignored, so
                // a malformed string never replaces the exception being built.
                return; //Not a real concern
            }

            ExtractConnectionDetails(sqlConnectionStringBuilder);
        }

        private void ExtractConnectionDetails(SqlConnectionStringBuilder sqlConnectionStringBuilder)
        {
            if (sqlConnectionStringBuilder == null)
                return;

            // Copies the values as the builder reports them, which may be empty strings when the
            // connection string omits those keys.
            DataSource = sqlConnectionStringBuilder.DataSource;
            InitialCatalog = sqlConnectionStringBuilder.InitialCatalog;
        }

        /// <summary>
        /// Overriden ToString method.
        /// </summary>
        public override string ToString()
        {
            // Appends only the parts that are set. With DataSource srv and InitialCatalog db, the
            // result ends with ", Database is invalid. Datasource: srv. InitialCatalog: db."
            string baseString = base.ToString() + ", Database is invalid.";
            if (!string.IsNullOrEmpty(DataSource))
                baseString += " Datasource: " + DataSource + ".";

            if (!string.IsNullOrEmpty(InitialCatalog))
                baseString += " InitialCatalog: " + InitialCatalog + ".";

            return baseString;
        }
    }
}
