/*
 * Seven choices, 0 to 6, for which of transmittal id, company name and classification form a
 * folder name.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum StorageFolderNameMacro : int
    {
        TransmittalId = 0,
        TransmittalIdAndCompanyName = 1,
        CompanyNameAndTransmittalId = 2,
        CompanyName = 3,
        ClassificationAndTransmittalId = 4,
        Classification = 5,
        CompanyNameAndClassificationLbl = 6
    }
}
