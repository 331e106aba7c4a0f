/*
 * Translates between the remote ResponseType enum and PWResponseType in both directions, using a
 * single pair table that a static constructor loads into two dictionaries. The extension methods
 * only forward to the matching From overload, which the compiler chooses by argument type.
 */
using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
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
            // Some pairs rename the value: WillNotRespond maps to DeclinedToRespond,
            // ReviseResubmit to RejectedToReviseAndResubmit, CommentOnly to Commented and Pending
            // to None. Each value may appear on only one side of one pair, because Add throws on a
            // duplicate key and the type would then fail to initialise.
            var l = new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>[]
            {
                new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(
                    BRIRIBEX.Model.Enum.ResponseType.Approved, PWResponseType.Approved),
                    new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(
                    BRIRIBEX.Model.Enum.ResponseType.ApprovedWithComments, PWResponseType.ApprovedWithComments),
                    new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(
                    BRIRIBEX.Model.Enum.ResponseType.WillNotRespond, PWResponseType.DeclinedToRespond),
                    new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(
                    BRIRIBEX.Model.Enum.ResponseType.ReviseResubmit, PWResponseType.RejectedToReviseAndResubmit),
                    new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(
                    BRIRIBEX.Model.Enum.ResponseType.CommentOnly, PWResponseType.Commented),
                    new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(
                    BRIRIBEX.Model.Enum.ResponseType.Pending, PWResponseType.None),
                    new KeyValuePair<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(
                    BRIRIBEX.Model.Enum.ResponseType.Rejected, PWResponseType.Rejected),
            };

            s_btsTypeToPwType = new Dictionary<BRIRIBEX.Model.Enum.ResponseType, PWResponseType>(l.Length);
            foreach (var p in l)
            {
                s_btsTypeToPwType.Add(p.Key, p.Value);
            }

            s_pwTypeToBtsType = new Dictionary<PWResponseType, BRIRIBEX.Model.Enum.ResponseType>(l.Length);
            foreach (var p in l)
            {
                s_pwTypeToBtsType.Add(p.Value, p.Key);
            }
        }

        public static PWResponseType From(BRIRIBEX.Model.Enum.ResponseType r)
        {
            // Throws KeyNotFoundException for any enum value not listed in the pair table, in both
            // directions.
            return s_btsTypeToPwType[r];
        }

        public static BRIRIBEX.Model.Enum.ResponseType From(PWResponseType r)
        {
            return s_pwTypeToBtsType[r];
        }
    }
}
