using WSGSharp;

namespace BTSTypes.Objects
{
    //
    // Summary:
    //     The class providing the API for working with the Design Integration Storage Settings
    //     entity.
    public interface IDesignIntegrationStorageSettingsClass : IClass<DesignIntegrationStorageSettings>
    {
        // Summary:
        //     Create the Design Integration Storage Settings for the defined repository.
        //
        // Parameters:
        //   repository:
        //     Identifier of the repository.
        //
        //   value:
        //     Values for the Design Integration Storage Settings.
        //
        // Returns:
        //     Created Design Integration Storage Settings instance for the defined repository.
        DesignIntegrationStorageSettings Create(string repository, DesignIntegrationStorageSettings value);
    }
}
