/*
 * Defines response attachment data and a two-way mapping between ResponseType and PWResponseType.
 * A static constructor builds both lookup dictionaries once from a single pair list. The extension
 * methods delegate to the converter's From overloads, so both directions stay consistent.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using TransmittalLib.Helpers;

namespace TransmittalTypes
{
    public class PWResponseAttachment
    {
        public Guid FileId;
        public Guid FileInstanceId;
        public string FileName;
        public string FileType;
        public Guid PWAttachmentGuid;
        public Guid BindingId;
        public Uri TransmittalDocUri;
        public PWAttachmentState State;
        public long Size;
        /// <summary>
        /// Starts at -1; PWForwardedRFIInfo sets it from the file's bindings.
        /// </summary>
        public int PwSequenceNo = -1;
    }

    /// <summary>
    /// Extension forms of the converter: ResponseType.Commented.ToPWResponseType() yields
    /// PWResponseType.Commented.
    /// </summary>
    public static class ResponseTypeExtensions
    {
        public static PWResponseType ToPWResponseType(this ResponseType type)
        {
            return ResponseTypeConverter.From(type);
        }

        public static ResponseType ToResponseType(this PWResponseType type)
        {
            return ResponseTypeConverter.From(type);
        }
    }

    public static class ResponseTypeConverter
    {
        private static readonly Dictionary<ResponseType, PWResponseType> s_btsTypeToPwType;

        private static readonly Dictionary<PWResponseType, ResponseType> s_pwTypeToBtsType;

        static ResponseTypeConverter()
        {
            // Each pair maps by matching name except NotApproved, which pairs with
            // RejectedToReviseAndResubmit, so converting NotApproved there and back returns
            // NotApproved.
            var mapping = new[]
            {
                new KeyValuePair<ResponseType, PWResponseType>(ResponseType.Approved, PWResponseType.Approved),
                new KeyValuePair<ResponseType, PWResponseType>(ResponseType.ApprovedWithComments,
                    PWResponseType.ApprovedWithComments),
                new KeyValuePair<ResponseType, PWResponseType>(ResponseType.DeclinedToRespond,
                    PWResponseType.DeclinedToRespond),
                new KeyValuePair<ResponseType, PWResponseType>(ResponseType.NotApproved,
                    PWResponseType.RejectedToReviseAndResubmit),
                new KeyValuePair<ResponseType, PWResponseType>(ResponseType.Commented, PWResponseType.Commented),
                new KeyValuePair<ResponseType, PWResponseType>(ResponseType.None, PWResponseType.None),
                new KeyValuePair<ResponseType, PWResponseType>(ResponseType.Rejected, PWResponseType.Rejected)
            };

            s_btsTypeToPwType = new Dictionary<ResponseType, PWResponseType>(mapping.Length);

            foreach (var item in mapping)
            {
                // Dictionary.Add throws on a duplicate key, so every value on each side of the
                // list must appear once, or the type initializer fails and the converter becomes
                // unusable.
                s_btsTypeToPwType.Add(item.Key, item.Value);
            }

            s_pwTypeToBtsType = new Dictionary<PWResponseType, ResponseType>(mapping.Length);

            foreach (var item in mapping)
            {
                s_pwTypeToBtsType.Add(item.Value, item.Key);
            }
        }

        /// <summary>
        /// A value not in the pair list throws KeyNotFoundException in either direction.
        /// </summary>
        public static PWResponseType From(ResponseType r)
        {
            return s_btsTypeToPwType[r];
        }

        public static ResponseType From(PWResponseType r)
        {
            return s_pwTypeToBtsType[r];
        }
    }
}
