using WSGSharp;

namespace BTSTypes.Objects
{
    //
    // Summary:
    //     The class providing the API for working with the Project Share Storage Settings
    //     entity.
    public interface IProjectShareStorageSettingsClass : IClass<ProjectShareStorageSettings>
    {
        // Summary:
        //     Create the Project Share Storage Settings for the defined repository.
        //
        // Parameters:
        //   repository:
        //     Identifier of the repository.
        //
        //   value:
        //     Values for the Project Share Storage Settings.
        //
        // Returns:
        //     Created Project Share Storage Settings instance for the defined repository.
        ProjectShareStorageSettings Create(string repository, ProjectShareStorageSettings value);    }
}
