/*
 * Declares a command handler: an availability check, a start veto and an end notice per object.
 */
using PwdiProject;
using PwdiProjectPresentation;
using System;


namespace ProjectPlugin.CommandHandlers
{
    public interface ICmdHandler
    {

        bool? CanExecute(NamedObject obj);
        bool WillStart(NamedObject obj);
        void Ended(NamedObject obj);
        Type Type { get; }
        CommandId Id { get; }

    }

}
