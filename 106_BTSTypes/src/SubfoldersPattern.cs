/*
 * Lists seven subfolder patterns; TransmittalId is 0 and the rest count up implicitly, so
 * CompanyNameClassificationLbl is 6.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public enum SubfoldersPattern
    {
        TransmittalId = 0,

        TransmittalIdCompanyName,

        CompanyNameTransmittalId,

        CompanyName,

        ClassificationLblTransmittalId,

        ClassificationLbl,

        CompanyNameClassificationLbl
    }
}
