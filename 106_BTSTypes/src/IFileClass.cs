/*
 * Declares file creation alone, either directly with an optional authentication token or as an
 * ICreateRequestMessage<File>. It does not extend IClass.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using WSGSharp;

namespace BTSTypes
{
    public interface IFileClass
    {
        #region Create

        /// <summary>
        /// revision and type are nullable with null defaults, unlike the int revision defaulting to
        /// 0 in IFileBindingClass.
        /// </summary>
        File Create(
            string repositoryId,
            string url,
            string name,
            long size,
            FileSourceType sourceType,
            int? revision = null,
            FileType? type = null,
            string authenticationToken = null);

        #endregion Create

        #region CreateRequest

        ICreateRequestMessage<File> CreateRequest(
            string repositoryId,
            string url,
            string name,
            long size,
            FileSourceType sourceType,
            int? revision = null,
            FileType? type = null);

        #endregion CreateRequest
    }

}
