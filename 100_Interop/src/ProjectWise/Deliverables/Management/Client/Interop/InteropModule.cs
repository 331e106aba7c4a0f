/*
 * Copies transmittal purposes and portal project details out of raw native memory into managed
 * objects by reading fields at fixed byte offsets. Strings go through ReadNativeString, which
 * picks between inline and pointed-to text. The purpose's response count comes from
 * GetResponseCount, which divides the span between two stored addresses by the 72-byte record
 * size. That count sizes the managed response array and bounds the loop over the records.
 */
using System;
using System.Runtime.InteropServices;

namespace ProjectWise.Deliverables.Management.Client.Interop
{
    /// <summary>
    /// Converts native transmittal and project data into the managed types.
    /// </summary>
    internal partial class InteropModule
    {
        /// <summary>
        /// Byte stride between consecutive native response records; both the count and the
        /// per-record address depend on it.
        /// </summary>
        private const int ResponseTypeSize = 72;

        /// <summary>
        /// Fills a managed transmittal purpose from its native counterpart.
        /// </summary>
        internal static unsafe void ToManaged(DataCommunication* dataCommunication, Purpose* native, Managed.TransmittalTypes.TransmittalPurpose managed)
        {
            byte* purpose = (byte*)native;

            managed.Id = (Guid)Marshal.PtrToStructure(new IntPtr(purpose + 48), typeof(Guid));
            managed.Name = ReadNativeString(purpose);
            managed.IsAckRequired = *(int*)(purpose + 24) != 0;
            managed.IsResponseRequired = *(int*)(purpose + 28) != 0;
            managed.IsConfidential = *(int*)(purpose + 32) != 0;

            // A count above int.MaxValue would wrap negative in the (int) cast used to size the
            // array, so it is rejected first.
            if (GetResponseCount(purpose) > int.MaxValue)
            {
                throw new Exception("~Responses size overflow.");
            }

            // A nonzero flag at offset 80 means the string at offset 64 holds a value; otherwise
            // EBUri is left as it was.
            if (*(int*)(purpose + 80) != 0)
            {
                managed.EBUri = ReadNativeString(purpose + 64);
            }

            uint responseCount = GetResponseCount(purpose);
            managed.Responses = new Managed.TransmittalTypes.TransmittalResponse[(int)responseCount];

            for (uint index = 0; index < GetResponseCount(purpose); index++)
            {
                // Record address is the base pointer stored at offset 36 plus index times 72, so
                // index 2 lands 144 bytes in.
                byte* response = *(byte**)(purpose + 36) + index * ResponseTypeSize;

                managed.Responses[index] = new Managed.TransmittalTypes.TransmittalResponse();
                managed.Responses[index].Name = ReadNativeString(response);
                managed.Responses[index].Type = ToManaged(dataCommunication, (_response_status)(*(int*)(response + 40)));
                managed.Responses[index].Id = (Guid)Marshal.PtrToStructure(new IntPtr(response + 24), typeof(Guid));

                if (*(int*)(response + 64) != 0)
                {
                    managed.Responses[index].EBUri = ReadNativeString(response + 48);
                }
            }
        }

        /// <summary>
        /// Builds the managed project information for a portal project.
        /// </summary>
        internal static unsafe Managed.TransmittalTypes.PWProjectInfo ToManagedProjectInfo(DataCommunication* dataCommunication, PortalProjectInfo* info)
        {
            byte* portal = (byte*)info;

            // The base project info is built from the settings block starting at offset 116; the
            // portal fields are then added on top.
            Managed.TransmittalTypes.PWProjectInfo projectInfo = ToManaged(dataCommunication, (ProjectSettingsPersistedInfo*)(portal + 116));
            projectInfo.PortalInfo = new Managed.TransmittalTypes.PWPortalProjectInfo();
            projectInfo.PortalInfo.Name = ReadNativeString(portal + 20);
            projectInfo.PortalInfo.Manager = ReadNativeString(portal + 44);
            projectInfo.PortalInfo.DocumentController = ReadNativeString(portal + 68);
            return projectInfo;
        }

        internal static unsafe void NotifyAction(DataCommunication* dataCommunication, _GUID* action)
        {
        }

        /// <summary>
        /// Gets the number of native responses held by a purpose.
        /// </summary>
        private static unsafe uint GetResponseCount(byte* purpose)
        {
            byte* responses = purpose + 36;
            // Reads the end and start values and divides their difference by the record size: 216
            // minus 0 gives 3.
            return (uint)((*(int*)(responses + 4) - *(int*)responses) / ResponseTypeSize);
        }

        /// <summary>
        /// Reads the text of a native wide string.
        /// </summary>
        private static unsafe string ReadNativeString(byte* nativeString)
        {
            char* text;
            // A value of 8 or more at offset 20 means the text sits behind the pointer at the
            // start; below 8 it is stored inline.
            if (8u <= *(uint*)(nativeString + 20))
            {
                text = *(char**)nativeString;
            }
            else
            {
                text = (char*)nativeString;
            }
            // Copies characters up to the first null char.
            return new string(text);
        }
    }
}
