namespace DmxImportExport
{
    /// <summary>
    /// Results of the export steps that ExportProcessor reports to the wizard (MSG_OPERATION_DATA / _ABORT). Ok is no
    /// error; every failure is error 1 (Err_1: the data to be exported is invalid), detailed by the processor's last
    /// error message.
    /// </summary>
    public enum Result
    {
        Ok = 0,
        DataAcquisitionFailure = 1,
        DocumentNotFound = 1,
        EmptyData = 1,
        FileWriteFailure = 1,
        ProjectNotFound = 1
    }
}
