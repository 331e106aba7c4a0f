/*
 * Maps an HTTP status answered by a project storage to a localized message for the user.
 */
using System.Net;

namespace PwdiProjectPresentation.Utils
{
    /// <summary>
    /// Texts for the users of the status codes that the project storages answer
    /// </summary>
    public static class ErrorUtils
    {
        public static string ToErrorDescription(this HttpStatusCode status, string objectName = null)
        {
            // An empty name counts as no name, so the generic texts are used.
            bool named = !string.IsNullOrEmpty(objectName);
            switch (status)
            {
                case HttpStatusCode.NotFound:
                    // With a name, the name is formatted into the text. For example, NotFound with
                    // "Plan.dgn" puts "Plan.dgn" into the not-found text.
                    return named ? string.Format(LocalizedStrings.ErrorUtils_ToErrorDescription__0__is_not_found, objectName) : LocalizedStrings.ErrorUtils_ToErrorDescription_Not_Found;
                case HttpStatusCode.NotModified:
                    return named ? string.Format(LocalizedStrings.ErrorUtils_ToErrorDescription__0__is_not_modified, objectName) : LocalizedStrings.ErrorUtils_ToErrorDescription_Not_modified;
                case HttpStatusCode.Forbidden:
                    return named ? string.Format(LocalizedStrings.ErrorUtils_ToErrorDescription_Access_to__0__is_denied, objectName) : LocalizedStrings.ErrorUtils_ToErrorDescription_Access_denied;
                case HttpStatusCode.NotAcceptable:
                    return named ? string.Format(LocalizedStrings.ErrorUtils_ToErrorDescription_Action_is_not_acceptable_for__0_, objectName) : LocalizedStrings.ErrorUtils_ToErrorDescription_Not_Acceptable;
                case HttpStatusCode.Unauthorized:
                    // Unauthorized, BadRequest and RequestTimeout give fixed texts and ignore
                    // objectName.
                    return LocalizedStrings.ErrorUtils_ToErrorDescription_User_is_not_logged_in;
                case HttpStatusCode.BadRequest:
                    return LocalizedStrings.ErrorUtils_ToErrorDescription_Bad_request;
                case HttpStatusCode.RequestTimeout:
                    return LocalizedStrings.ErrorUtils_TimeoOut;
                default:
                    // Every status not listed above, success codes included, gets the generic
                    // server-error text.
                    return LocalizedStrings.ErrorUtils_ToErrorDescription_Unknown_error_on_server;
            }
        }
    }
}
