namespace Bentley.Deliverables.Controller
{
    public enum ImportAction
    {
        Default,
        Overwrite,
        CreateNewVersion,
        Skip
    };

    public enum ImportResult
    {
        Cancelled,
        Imported,
        PackageRejected,
    };
}
