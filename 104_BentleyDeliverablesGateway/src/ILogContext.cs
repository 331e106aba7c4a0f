namespace Bentley.Deliverables.Gateway
{
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;
    using BTSTypes;
    using WSGSharp;

    /// <summary>
    /// A log context is a scoped logging interface, this interface allows for
    /// log lines to be added as well as log sub entries.
    /// </summary>
    public interface ILogContext : ILogEntry
    {
        /// <summary>
        /// Log a single line
        /// </summary>
        /// <param name="line">line, this is the format string</param>
        /// <param name="args">formatting args</param>
        void Log( string line, params object[] args );

        /// <summary>
        /// Log a single line
        /// </summary>
        /// <param name="line"></param>
        void Log( string line );

        /// <summary>
        /// Create a sub scope, A sub scope will write out as a child of this scope.
        /// Therefore allowing us to use a fluent building pattern to build heirachial
        /// and decorated diagnostic messages.
        /// </summary>
        /// <param name="scopeName">Scope name</param>
        /// <param name="args">Formatting args</param>
        /// <returns></returns>
        ILogContext CreateScope( string scopeName, params object[] args );


        /// <summary>
        /// Create a sub scope, A sub scope will write out as a child of this scope.
        /// Therefore allowing us to use a fluent building pattern to build heirachial
        /// and decorated diagnostic messages.
        /// </summary>
        /// <param name="scopeName">Scope name</param>
        /// <returns></returns>
        ILogContext CreateScope( string scopeName );

        /// <summary>
        /// WSG Crud requests can be batched together for performance, in order to 
        /// log their performance, we need to be able to create shoot through
        /// scopes that also allow for child scopes.
        /// </summary>
        /// <param name="title"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        IMultipleRequestContext StartMultipleRequestScope
        (
            string title,
            params ICrudRequestMessage[] args
        );
    }

    /// <summary>
    /// An abstract auditing log record entry
    /// </summary>
    public interface ILogEntry
    {
        string Label { get; }

        string CreateString( int indent );
    }

    /// <summary>
    /// Multiple Request context
    /// </summary>
    public interface IMultipleRequestContext : ILogContext, ILogEntry
    {
        void Add( ICrudRequestMessage request );

        bool Any();

        IEnumerable<Object> Execute( IRepository repository );

        Task<IEnumerable<Object>> ExecuteAsync( Repository repository );

        void SetCanSplit( int approximateChunkSize );

        void MarkMilestone();
    }
}
