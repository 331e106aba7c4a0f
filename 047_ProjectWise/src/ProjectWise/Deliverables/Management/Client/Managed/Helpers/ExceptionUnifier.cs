/*
 * Turns any exception into one exception type carrying a display message and keeps the original as
 * the inner exception. For a WSGSharp Error, Convert reads a numeric pwdmError code from the
 * server error. For the one handled code, it also deserializes a user list from additionalData. It
 * then picks a localized resource message. Any other exception keeps its own Message.
 */
using System.Runtime.Serialization;
using System;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using WSGSharp;
using BTSTypes;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using ProjectWise.Managed.API;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Exception class for unify common errors processing
    /// </summary>
    [Serializable]
    public class ExceptionUnifier : Exception
    {
        /// <summary>
        /// The only code with its own message; its additionalData is read as a list of users.
        /// </summary>
        private const uint PwdmCannotAddReviewersWithoutPermissions = 1002003001u;

        public ExceptionUnifier()
        {
        }

        public ExceptionUnifier(string message)
            : base(message)
        {
        }

        public ExceptionUnifier(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        protected ExceptionUnifier(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context)
        {
        }

        public static ExceptionUnifier Convert(Exception exception)
        {
            string message;
            uint? pwdmApiError = null;

            var err = exception as Error;
            if (err != null)
            {
                pwdmApiError = GetPwdmApiErrorCode(err);
                // Data is non-null only for the handled code, so a missing or other code yields
                // the generic shared message.
                message = GetPwdmApiErrorMessageL10n(pwdmApiError, GetPwdmApiErrorData(err));
            }
            else
            {
                message = exception.Message;
            }

            var asError = new ExceptionUnifier(message, exception);
            
            return asError;
        }

        public static uint? GetPwdmApiErrorCode(Error wsgError)
        {
            uint? errorCode = null;

            var wsgApiError = wsgError?.WSGServerError;
            // The ?? false covers a null server error. The value goes through the JSON token's
            // explicit UInt32 conversion, which throws if it is not numeric.
            if (wsgApiError?.AdditionalData.ContainsKey("pwdmError") ?? false)
            {
                errorCode = (UInt32)wsgApiError.AdditionalData["pwdmError"];
            }

            return errorCode;
        }

        public static string GetPwdmApiErrorMessageL10n(uint? pwdmApiErrorCode, object data)
        {
            var ret = pwdmApiErrorCode.HasValue ? GetErrorMessage(pwdmApiErrorCode.Value, data) : Resources.Shared_Error_MessageText;
            return ret;
        }

        public static object GetPwdmApiErrorData(Error wsgError)
        {
            if (wsgError == null)
            {
                return null;
            }

            var wsgApiError = wsgError.WSGServerError;
            JToken json = null;

            // Returns null unless an additionalData entry exists and the code matches the handled
            // one.
            if (wsgApiError == null || !wsgApiError.AdditionalData.TryGetValue("additionalData", out json))
            {
                return null;
            }

            var pwdmApiErrorCode = GetPwdmApiErrorCode(wsgError);
            if (!pwdmApiErrorCode.HasValue || pwdmApiErrorCode.Value != PwdmCannotAddReviewersWithoutPermissions)
            {
                return null;
            }

            // Deserializes the JSON array into UserInfo items, which GetErrorMessage casts back to
            // IEnumerable<UserInfo>.
            var insufficientRightUsers = json.ToObject(typeof(IEnumerable<UserInfo>));

            return insufficientRightUsers;
        }

        public static string GetErrorMessage(uint errorCode, object data)
        {
            switch (errorCode)
            {
                case PwdmCannotAddReviewersWithoutPermissions:
                    var users = data as IEnumerable<UserInfo>;
                    if (users == null)
                    {
                        return Resources.Shared_Error_MessageText;
                    }
                    // Each user's display name falls back to the email, and names are joined with
                    // ", ". So users A and B fill the resource format with "A, B".
                    var usersNames = users.Select(x => x.GetDisplayName());
                    return string.Format(Resources.Error_Could_Not_Add_Reviewers, string.Join(", ", usersNames));

                default:
                    return Resources.Shared_Error_MessageText;
            }
        }
    }
}
