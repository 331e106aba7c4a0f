namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IConnectedContext
    {
        int? ContextTypeId { get; set; }

        string Name { get; set; }

        string Number { get; set; }
    }
}
