/*
 * Declares what a project holder exposes to the presentation layer: the project document and its
 * manager, the browser view model, parameter and link services, and application info. It also
 * raises an update for the current object, whose argument defaults to null.
 */
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.Parameters;
using SolriLia;
using PwdiProject;

namespace PwdiProjectPresentation.ProjectPresentation
{
    public interface IProjectHolder
    {
        ProjectDocument ProjectDocument { get; }
        ProjectDocumentManager ProjectDocManager { get; }
        void RaiseCurrentObjectUpdated(NamedObject obj = null);
        ProjectBrowserViewModel ProjectBrowserViewModel { get; }

        IParameterProvider ParameterProvider { get; }

        ILinkService LinkReloader { get;}

        IAppInfoProvider AppInfo { get; }
    }

    public interface IAppInfoProvider
    {
        string AppName { get; }

        string AppFullName { get; }

        int VersionYear { get; }
    }
}
