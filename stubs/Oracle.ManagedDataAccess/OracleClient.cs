// Stand-in for the Oracle data provider Oracle.ManagedDataAccess.Client (OracleConnection, OracleCommand,
// OracleParameter, OracleDbType). There is no Oracle server to be had: commands and parameters are built as
// the callers build them, and opening a connection fails as it does where no server answers.
namespace Oracle.ManagedDataAccess.Client
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;

    /// <summary>Oracle types of parameters.</summary>
    public enum OracleDbType
    {
        RefCursor = 121,
    }

    /// <summary>A connection to an Oracle server.</summary>
    public sealed class OracleConnection : DbConnection
    {
        private ConnectionState m_state = ConnectionState.Closed;

        public OracleConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public override string ConnectionString { get; set; }

        public override string Database => string.Empty;

        public override string DataSource => new DbConnectionStringBuilder { ConnectionString = ConnectionString }.TryGetValue("Data Source", out var ds) ? (string)ds : string.Empty;

        public override string ServerVersion => string.Empty;

        public override ConnectionState State => m_state;

        public override void Open()
        {
            // Every call throws InvalidOperationException naming the Data Source, and State stays
            // Closed, so no command ever runs; the provider's Open connects, or throws an
            // OracleException when no server answers.
            throw new InvalidOperationException(string.Format("No Oracle server answers at '{0}'.", DataSource));
        }

        public override void Close()
        {
            m_state = ConnectionState.Closed;
        }

        public override void ChangeDatabase(string databaseName)
        {
            throw new InvalidOperationException("The connection is not open.");
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            throw new InvalidOperationException("The connection is not open.");
        }

        protected override DbCommand CreateDbCommand()
        {
            return new OracleCommand { Connection = this };
        }
    }

    /// <summary>A command to an Oracle server.</summary>
    public sealed class OracleCommand : DbCommand
    {
        private readonly OracleParameterCollection m_parameters = new OracleParameterCollection();

        /// <summary>Binds parameters by name instead of by position.</summary>
        public bool BindByName { get; set; }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbParameterCollection DbParameterCollection => m_parameters;
        protected override DbTransaction DbTransaction { get; set; }

        public override void Cancel()
        {
        }

        public override int ExecuteNonQuery()
        {
            throw NotOpen();
        }

        public override object ExecuteScalar()
        {
            throw NotOpen();
        }

        public override void Prepare()
        {
        }

        protected override DbParameter CreateDbParameter()
        {
            return new OracleParameter();
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            throw NotOpen();
        }

        private static Exception NotOpen()
        {
            return new InvalidOperationException("The connection is not open.");
        }
    }

    /// <summary>A parameter of an Oracle command.</summary>
    public sealed class OracleParameter : DbParameter
    {
        /// <summary>
        /// Setting this leaves DbType as it was, whereas the provider's parameter keeps
        /// OracleDbType and DbType in step.
        /// </summary>
        public OracleDbType OracleDbType { get; set; }
        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override object Value { get; set; }

        public override void ResetDbType()
        {
            DbType = DbType.String;
        }
    }

    /// <summary>The parameters of an Oracle command.</summary>
    public sealed class OracleParameterCollection : DbParameterCollection
    {
        private readonly List<DbParameter> m_items = new List<DbParameter>();

        public override int Count => m_items.Count;
        public override object SyncRoot => m_items;

        public override int Add(object value)
        {
            m_items.Add((DbParameter)value);
            return m_items.Count - 1;
        }

        public override void AddRange(Array values)
        {
            foreach (var v in values)
            {
                Add(v);
            }
        }

        public override void Clear() => m_items.Clear();
        public override bool Contains(object value) => m_items.Contains((DbParameter)value);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)m_items).CopyTo(array, index);
        public override IEnumerator GetEnumerator() => m_items.GetEnumerator();
        public override int IndexOf(object value) => m_items.IndexOf((DbParameter)value);
        public override int IndexOf(string parameterName) => m_items.FindIndex(p => p.ParameterName == parameterName);
        public override void Insert(int index, object value) => m_items.Insert(index, (DbParameter)value);
        public override void Remove(object value) => m_items.Remove((DbParameter)value);
        public override void RemoveAt(int index) => m_items.RemoveAt(index);
        public override void RemoveAt(string parameterName) => m_items.RemoveAt(IndexOf(parameterName));
        protected override DbParameter GetParameter(int index) => m_items[index];
        protected override DbParameter GetParameter(string parameterName) => m_items[IndexOf(parameterName)];
        protected override void SetParameter(int index, DbParameter value) => m_items[index] = value;
        protected override void SetParameter(string parameterName, DbParameter value) => m_items[IndexOf(parameterName)] = value;
    }
}
