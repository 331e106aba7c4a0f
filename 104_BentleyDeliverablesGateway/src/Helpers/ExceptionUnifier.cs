using Bentley.Deliverables.Gateway;
using BTSTypes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using WSGSharp;

namespace Bentley.Deliverables.Gateway.Helpers
{
    [Serializable()]
    public class ExceptionUnifier : Exception
    {
        public ExceptionUnifier() : base() { }
        public ExceptionUnifier(string message) : base(message) {
        }
        public ExceptionUnifier(string message, Exception innerException) : base(message, innerException) { }

        protected ExceptionUnifier(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context) { }

        /// <summary>
        /// Converts an Exception raised by any Service API to the ExceptionUnifier
        /// </summary>
        /// <param name="exception"></param>
        /// <returns></returns>
        public static ExceptionUnifier Convert(Exception exception)
        {
            string exceptionMessage = null;
            if (exception is WSGSharp.Error wsgSharpError)
            {
                uint? pwdmApiErrorCode = GetPwdmApiErrorCode(wsgSharpError);
                object pwdmApiErrorData = GetPwdmApiErrorData(wsgSharpError);
                exceptionMessage = GetPwdmApiErrorMessageL10n(pwdmApiErrorCode, pwdmApiErrorData);
            }
            else
            {
                exceptionMessage = exception.Message;
            }
            return new ExceptionUnifier(exceptionMessage, exception);
        }


        /// <summary>
        /// If available, gets the error code from the <see cref="WSGServerError.AdditionalData"/>.
        /// The error code is "the Internal Error Code attribute in the Management API WSError type".
        /// </summary>
        /// <param name="wsgError">The WSG error instance or null</param>
        /// <returns>Management API message ID (error code)</returns>
        public static uint? GetPwdmApiErrorCode(WSGSharp.Error wsgError)
        {
            uint? pwdmError = null;
            var serverError = wsgError?.WSGServerError;
            if (serverError != null && serverError.AdditionalData.ContainsKey("pwdmError"))
            {
                pwdmError = (uint)serverError.AdditionalData["pwdmError"];
            }

            return pwdmError;
        }


        /// <summary>
        /// Gets the user-facing localized text for the service error message.
        /// >= 1002001000 InvalidArgument All of the errors returned to WSG are of the form 1002XXXXXX.
        /// If additionalData > 0:
        /// 1002003001 AddMembersToHoldError Error adding one or more members to a hold. GetAdditionalData returns a list of users that cannot be added to a hold.
        /// </summary>
        /// <param name="pwdmApiErrorCode">The PWDM API error code</param>
        /// <param name="data">Additional data that comes with the error code</param>
        /// <returns>Textual description derived from resources for the given error as per the Management API documentation</returns>
        public static string GetPwdmApiErrorMessageL10n(uint? pwdmApiErrorCode, object data)
        {
            if (pwdmApiErrorCode == null)
                return Gateway.Properties.Resources.Shared_Error_MessageText;

            return GetErrorMessage(pwdmApiErrorCode.Value, data);
        }


        /// <summary>
        /// If available, gets the additional data from the <see cref="WSGServerError.AdditionalData"/>
        /// </summary>
        /// <param name="wsgError">The WSG error instance or null</param>
        /// <returns>The additional data if any or null</returns>
        public static object GetPwdmApiErrorData(Error wsgError)
        {
            if (wsgError == null)
            {
                return null;
            }

            WSGServerError serverError = wsgError.WSGServerError;
            Newtonsoft.Json.Linq.JToken additionalData = null;

            if (serverError == null || !serverError.AdditionalData.TryGetValue("additionalData", out additionalData))
            {
                return null;
            }
            uint? pwdmError = GetPwdmApiErrorCode(wsgError);
            if (pwdmError == null || pwdmError.Value != Bentley.Bts.Exceptions.ErrorIdConstants.InvalidAdditionalReviewers)
            {
                return null;
            }

            return additionalData.ToObject(typeof(IEnumerable<UserInfo>));
        }

        /// <summary>
        /// Gets an error message of the Management API WSError type
        /// </summary>
        /// <param name="errorCode">The Management API error code</param>
        /// <param name="data">Data of the specific error perceived by the user/log, otherwise a default message</param>
        /// <returns></returns>
        public static string GetErrorMessage(uint errorCode, object data)
        {
            if (errorCode == Bentley.Bts.Exceptions.ErrorIdConstants.InvalidAdditionalReviewers)
            {
                var failedUsers = data as IEnumerable<UserInfo>;
                if (failedUsers == null)
                    return Gateway.Properties.Resources.Shared_Error_MessageText;

                IEnumerable<string> failedUsersAsText = failedUsers.Select(x => x.GetDisplayName());
                return string.Format(Gateway.Properties.Resources.Error_Could_Not_Add_Reviewers, string.Join(@", ", failedUsersAsText));
            }

            return Gateway.Properties.Resources.Shared_Error_MessageText;
        }
    }
}
