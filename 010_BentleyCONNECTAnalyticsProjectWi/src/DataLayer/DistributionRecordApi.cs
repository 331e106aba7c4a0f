/*
 * Stores and reloads revision records for distribution. InsertRecord serializes a capture's record
 * and writes it with its type, object id, revision and ordinal, and LoadEntryById reads a row back
 * and converts it to a DistributionRecordEntry DTO.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
    internal class DistributionRecordApi : IDistributionRecordApi
    {
        private readonly IDistributionRecordDao m_distributionRecordDao;

        /// <summary>
        /// Takes the record DAO from the data layer and chains to the constructor that accepts a
        /// DAO directly.
        /// </summary>
        public DistributionRecordApi(IPrivateDataLayer privateDataLayer) :this(privateDataLayer.DistributionRecordDao)
        {
        }

        public DistributionRecordApi(IDistributionRecordDao distributionRecordDao)
        {
            this.m_distributionRecordDao = distributionRecordDao;
        }

        public ulong? InsertRecord(IScopedConnection connection, RevisionCapture capture, ulong typeId)
        {
            // The record is serialized through DaoConvert before storing; the id the DAO returns,
            // or null, is passed back as is.
            var encoded = DaoConvert.SerializeRevisionRecord(capture.Record);
            return m_distributionRecordDao.InsertRecord(connection, typeId, capture.Record.Header.ObjectId, capture.ObjectRevisionNumber,
                capture.OrdinalNumber, encoded);
        }

        public DistributionRecordEntry LoadEntryById(IScopedConnection connection, ulong id)
        {
            DistributionRecordDaoEntry daoEntry = m_distributionRecordDao.LoadEntryById(connection, id);
            return DaoConvert.DistributionRecordDaoEntryToDto(daoEntry);
        }
    }
}
