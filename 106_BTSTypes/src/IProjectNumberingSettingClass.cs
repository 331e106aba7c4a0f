/*
 * Uses IGetUpdateClass for ProjectNumberingSetting; the body is empty.
 */
namespace BTSTypes
{
    public interface IProjectNumberingSettingClass : IGetUpdateClass<ProjectNumberingSetting>
    {
    }
}
