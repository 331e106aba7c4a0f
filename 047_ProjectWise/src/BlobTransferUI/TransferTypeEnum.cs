/*
 * Defines two transfer directions, download and upload, as enum values.
 */
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.WindowsAzure.Storage.Blob;

namespace BlobTransferUI
{
    public enum TransferTypeEnum
    {
        Download,
        Upload,
    }
}
