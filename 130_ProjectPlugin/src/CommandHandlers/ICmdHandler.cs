using System;
using PwdiProjectPresentation;
using PwdiProject;

namespace ProjectPlugin.CommandHandlers
{
    public interface ICmdHandler
    {
        /// <returns>  True if command can be executed on specified object;
        ///            False if command can't be executed on specified object;
        ///            null if method inapplicable to command
        /// </returns>
        bool? CanExecute( NamedObject obj );

        /// <summary>
        /// Indicates if provided object will start operation
        /// </summary>
        /// <param name="obj"></param>
        /// <returns>
        ///     true if object is process initiator, false otherwise
        /// </returns>
        bool WillStart( NamedObject obj );

        /// <summary>
        /// Signals that specific command ended its operation
        /// </summary>
        /// <param name="obj"></param>
        void Ended( NamedObject obj );

        /// <summary>
        /// Returns type object which can be handled
        /// </summary>
        Type Type
        {
            get;
        }

        /// <summary>
        /// Returns command id
        /// </summary>
        CommandId Id
        {
            get;
        }
    }
}
