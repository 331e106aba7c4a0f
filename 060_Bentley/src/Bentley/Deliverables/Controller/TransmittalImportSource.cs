using System.Runtime.ExceptionServices;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.GatewayLink;
using std;
using System.Runtime.InteropServices;

namespace Bentley.Deliverables.Controller
{
    public class TransmittalImportSource : BaseImportSource
    {
        unsafe TransmittalPropertyData* m_pData;

        public override unsafe int GetDownloadDialogTitle()
        {
            int resourceID;
            if (m_pData->persistedInfo.contentType != ((int)eTransmittalContentType.eTRANSMITTALCONTENTTYPE_ProjectNode))
            {
                resourceID = 1163;
            }
            else
            {
                resourceID = 1165;
            }
            return resourceID;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public override unsafe bool DoesRequireEnvironment()
        {
            return m_pData->isSubmittal != 0;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public override unsafe bool CanOpenFolderAfterImport()
        {
            return 0 == m_pData->isReadOnly;
        }

        internal override unsafe BaseImportSource.ImportType GetImportType()
        {
            if ((m_pData->persistedInfo.contentType != (int)eTransmittalContentType.eTRANSMITTALCONTENTTYPE_ProjectNode)
                && ((0 == m_pData->isSubmittal)
                    || (m_pData->persistedInfo.contentType != (int)eTransmittalContentType.eTRANSMITTALCONTENTTYPE_ProjectSubmittalRequirements)))
            {
                return ((0 == m_pData->isSubmittal) ? BaseImportSource.ImportType.Outbound : BaseImportSource.ImportType.Returned);
            }
            else
            {
                return BaseImportSource.ImportType.Incoming;
            }
        }

        [return: MarshalAs(UnmanagedType.U1)]
        internal override unsafe bool GetIsSubmittal()
        {
            return m_pData->isSubmittal != 0;
        }

        internal override unsafe TrRecipient* GetCurrentUser()
        {
            return getCurrentUser(&m_pData->persistedInfo);
        }

        internal override unsafe int GetImportedTitleTextRsc()
        {
            if (m_pData->isSubmittal == 0)
            {
                return 428;
            }
            else
            {
                return 427;
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                try
                {
                }
                finally
                {
                    base.Dispose(true);
                }
            }
            else
            {
                base.Dispose(false);
            }
        }
    }
}
