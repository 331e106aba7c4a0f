/*
 * Binds IGetUpdateClass to ProjectSchedulingSettings inside BTSTypes.Objects and declares nothing
 * more.
 */
namespace BTSTypes.Objects
{
    public interface IProjectSchedulingSettingsClass : IGetUpdateClass<ProjectSchedulingSettings>
    {
    }
}
