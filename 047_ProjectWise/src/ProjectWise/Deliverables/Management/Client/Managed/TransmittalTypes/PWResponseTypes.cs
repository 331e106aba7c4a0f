/*
 * Defines an attachment record and a two-way conversion between the BRIRIBEX ResponseType and
 * PWResponseType enums. The static constructor builds both lookup dictionaries from one pair
 * table, so each direction is the inverse of the other. The extension methods only forward to the
 * converter's From overloads, which index the dictionaries directly. Any value without a pair in
 * the table throws KeyNotFoundException.
 */
using System;
using System.Collections.Generic;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWResponseAttachment
    {
        public Guid FileId;
        public Guid FileInstanceId;
        public string FileName;
        public string FileType;
        /// <summary>
        /// Starts at -1 rather than 0 until a value is assigned.
        /// </summary>
        public int PwSequenceNo = -1;
        public string UploadedPath;
        public Guid PWAttachmentGuid;
        public Guid BindingId;
        public System.Uri TransmittalDocUri;
        public PWAttachmentState State;
        public long Size;
    }

    public static class ResponseTypeExtensions
    {
        public static PWResponseType ToPWResponseType(this BRIRIBEX.Model.Enum.ResponseType type)
        {
            return ResponseTypeConverter.From(type);
        }

        public static BRIRIBEX.Model.Enum.ResponseType ToResponseType(this PWResponseType type)
        {
            return ResponseTypeConverter.From(type);
        }
    }

    public static class ResponseTypeConverter
    {
        private static readonly Dictionary<BRIRIBEX.Model.Enum.ResponseType, PWResponseType> s_btsTypeToPwType;
        private static readonly Dictionary<PWResponseType, BRIRIBEX.Model.Enum.ResponseType> s_pwTypeToBtsType;

        static ResponseTypeConverter()
        {
            // Seven pairs. Any enum value added without a pair here makes From throw for that
            // value.
            var map = new [] {
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(BRIRIBEX.Model.Enum.ResponseType.Approved, PWResponseType.Approved),
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(BRIRIBEX.Model.Enum.ResponseType.ApprovedWithComments, PWResponseType.ApprovedWithComments),
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(BRIRIBEX.Model.Enum.ResponseType.DeclinedToRespond, PWResponseType.DeclinedToRespond),
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(BRIRIBEX.Model.Enum.ResponseType.RejectedToReviseAndResubmit, PWResponseType.RejectedToReviseAndResubmit),
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(BRIRIBEX.Model.Enum.ResponseType.Commented, PWResponseType.Commented),
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(BRIRIBEX.Model.Enum.ResponseType.None, PWResponseType.None),
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(BRIRIBEX.Model.Enum.ResponseType.Rejected, PWResponseType.Rejected),
            };

            s_btsTypeToPwType = new Dictionary<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(map.Length);
            // Add throws on a repeated key. A duplicate on either side of the table makes the type
            // initializer fail, and every later use of the class then throws
            // TypeInitializationException.
            foreach (var x in map) s_btsTypeToPwType.Add(x.Key, x.Value);

            s_pwTypeToBtsType = new Dictionary<PWResponseType, BRIRIBEX.Model.Enum.ResponseType>(map.Length);
            // Built from the same table with key and value swapped, so it is the inverse map.
            foreach (var x in map) s_pwTypeToBtsType.Add(x.Value, x.Key);
        }

        public static PWResponseType From(BRIRIBEX.Model.Enum.ResponseType r)
        {
            // Indexer lookup, not TryGetValue, so an unmapped value throws instead of returning a
            // default.
            return s_btsTypeToPwType[r];
        }

        public static BRIRIBEX.Model.Enum.ResponseType From(PWResponseType r)
        {
            return s_pwTypeToBtsType[r];
        }
    }
}
