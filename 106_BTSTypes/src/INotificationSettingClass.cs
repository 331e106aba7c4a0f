/*
 * Empty interface that binds IGetClass to NotificationSetting objects.
 */
namespace BTSTypes
{
    public interface INotificationSettingClass : IGetClass<NotificationSetting>
    {
    }
}
