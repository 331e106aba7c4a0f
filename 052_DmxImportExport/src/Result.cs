namespace DmxImportExport
{
    /// <summary>
    /// Results of the export steps that ExportProcessor reports to the wizard (MSG_OPERATION_DATA / _ABORT). Ok is no
    /// error; each failure has its own result, which the wizard shows as its text Err_&lt;result&gt;, followed by the
    /// processor's last error message.
    /// </summary>
    public enum Result
    {
        Ok = 0,
        DataAcquisitionFailure = 1,
        DocumentNotFound = 6,
        EmptyData = 7,
        FileWriteFailure = 8,
        ProjectNotFound = 9
    }
}
