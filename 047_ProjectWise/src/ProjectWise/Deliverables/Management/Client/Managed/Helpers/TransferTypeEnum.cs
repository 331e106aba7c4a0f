/*
 * Transfer direction with implicit values, so an unset value means Download.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    public enum TransferTypeEnum
    {
        /// <summary>
        /// 0
        /// </summary>
        Download,

        /// <summary>
        /// 1
        /// </summary>
        Upload
    };
}
