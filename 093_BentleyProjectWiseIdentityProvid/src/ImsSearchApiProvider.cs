using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Json;
using System.Text;

using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// This class is responsible for providing information about users from Search API as a member of IMS
    /// </summary>
    public class ImsSearchApiProvider
    {
        /// <summary>
        /// This method calls IMS search API and returns web response stream object.
        /// </summary>
        /// <param name="imsSearchApiUrl">IMS search API url.</param>
        /// <param name="authenticationToken">Authentication token used in web request.</param>
        /// <param name="timeout">Timeout for web request in miliseconds.</param>
        /// <returns>Web response stream.</returns>
        private static System.IO.Stream GetResponseStream(string imsSearchApiUrl, string authenticationToken, int timeout)
        {
            System.Net.HttpWebRequest request = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(imsSearchApiUrl);
            request.Method = "GET";
            request.ContentType = "application/json";
            request.Headers.Add(System.Net.HttpRequestHeader.Authorization, string.Format("SAML {0}", authenticationToken));
            request.Timeout = timeout;

            System.Net.WebResponse response = request.GetResponse();

            return response.GetResponseStream();
        }

        /// <summary>
        /// This method deserializes json response.
        /// </summary>
        /// <param name="response">Response from IMS search API.</param>
        /// <returns>Deserialized json response.</returns>
        private static SearchApiJsonResponse DeserializeResponse(System.IO.Stream response)
        {
            if (response == null)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), "Response stream is null.");
                return null;
            }

            using (response)
            {
                DataContractJsonSerializer ser = new DataContractJsonSerializer(typeof(SearchApiJsonResponse));
                SearchApiJsonResponse obj = ser.ReadObject(response) as SearchApiJsonResponse;
                return obj;
            }
        }

        /// <summary>
        /// Creates search url with given filter for groups.
        /// </summary>
        /// <param name="imsSearchApiUrl">IMS search API url.</param>
        /// <param name="groupFilter">Filter for which members are retrieved.</param>
        /// <returns>IMS search api url for users based on provided filters.</returns>
        private static string GetUsersInGroupSearchUrl(string imsSearchApiUrl, string groupFilter)
        {
            StringBuilder imsUrlstringBuilder = new StringBuilder();
            imsUrlstringBuilder.AppendFormat("{0}api/IMS/User/select?wt=json&indent=true&fq=GroupName:\"{1}\"", imsSearchApiUrl.EndsWith("/") ? imsSearchApiUrl : imsSearchApiUrl + "/", Uri.EscapeDataString((groupFilter ?? string.Empty).Replace("\\", "\\\\").Replace("\"", "\\\"")));
            return imsUrlstringBuilder.ToString();
        }

        /// <summary>
        /// Creates search url with given filter for organizations.
        /// </summary>
        /// <param name="imsSearchApiUrl">IMS search API url.</param>
        /// <param name="organizationId">Id of organization of which members are retrieved.</param>
        /// <returns>IMS search api url for users based on provided filters.</returns>
        private static string GetUsersInOrganizationSearchUrl(string imsSearchApiUrl, string organizationId)
        {
            StringBuilder imsUrlstringBuilder = new StringBuilder();
            imsUrlstringBuilder.AppendFormat("{0}api/IMS/User/select?&wt=json&indent=true", imsSearchApiUrl.EndsWith("/") ? imsSearchApiUrl : imsSearchApiUrl + "/");
            if (!string.IsNullOrEmpty(organizationId))
            {
                imsUrlstringBuilder.AppendFormat("&q=OrganizationId:\"{0}\"", organizationId);
            }

            return imsUrlstringBuilder.ToString();
        }

        /// <summary>
        /// Creates search api url in format: "&start=startValue&rows=rowsValue" and appends it to existing search api url.
        /// </summary>
        /// <param name="imsSearchApiUrl">Search API url that will be afterwards used for search.</param>
        /// <param name="startRow">Represents where response to search api call will start.</param>
        /// <param name="rowsToDisplay">Represents how many results to search api call will return.</param>
        /// <returns>Search API url with appended rows.</returns>
        private static string AppendRowsToSearchUrl(string imsSearchApiUrl, int startRow, int rowsToDisplay)
        {
            StringBuilder imsApiWithRowsUrlStringBuilder = new StringBuilder(imsSearchApiUrl);
            if (imsSearchApiUrl.EndsWith("&"))
            {
                imsApiWithRowsUrlStringBuilder.Remove(imsSearchApiUrl.Length - 1, 1);
            }

            if (startRow >= 0)
            {
                imsApiWithRowsUrlStringBuilder.AppendFormat("&start={0}", startRow);
            }

            if (rowsToDisplay > 0)
            {
                imsApiWithRowsUrlStringBuilder.AppendFormat("&rows={0}", rowsToDisplay);
            }

            return imsApiWithRowsUrlStringBuilder.ToString();
        }

        #region Helper methods for users

        /// <summary>
        /// Returns list of StsUser by making request for provided Search API URL.
        /// </summary>
        /// <param name="imsSearchApiUrl">Search API URL.</param>
        /// <param name="authenticationToken">IMS authentication token.</param>
        /// <param name="timeout">Timeout for web request.</param>
        /// <returns>List of users retrieved from search api.</returns>
        private static List<StsUser> GetUsers(string imsSearchApiUrl, string authenticationToken, int timeout)
        {
            List<StsUser> availableMembers = new List<StsUser>();
            int startRow = 0;
            int fetchRows = -1;
            bool ignoreWebExceptions = true;
            while (ignoreWebExceptions)
            {
                string imsSearchApiWithRowsUrl = AppendRowsToSearchUrl(imsSearchApiUrl, startRow, fetchRows);
                SearchApiJsonResponse searchApiResponse = DeserializeResponse(GetResponseStream(imsSearchApiWithRowsUrl, authenticationToken, timeout));
                if (searchApiResponse == null)
                {
                    ignoreWebExceptions = false;
                    continue;
                }

                foreach (SearchApiResponseDoc doc in searchApiResponse.Response.Docs)
                {
                    StsUser userResponse = new StsUser();
                    userResponse.Email = doc.Email;
                    userResponse.FirstName = doc.FirstName;
                    userResponse.LastName = doc.LastName;
                    userResponse.OrganizationId = doc.OrganizationId;
                    userResponse.OrganizationName = doc.OrganizationName;
                    userResponse.UserId = doc.UserId;
                    if (doc.GroupNames != null)
                    {
                        for (int groupIndex = 0; groupIndex < doc.GroupNames.Count; groupIndex++)
                        {
                            UserGroup group = new UserGroup(doc.GroupNames[groupIndex], doc.GroupIds[groupIndex], doc.IsFederatedGroups[groupIndex]);
                            userResponse.GroupName.Add(group);
                        }
                    }

                    availableMembers.Add(userResponse);
                }

                startRow += searchApiResponse.Response.Docs.Count;
                fetchRows = searchApiResponse.Response.NumFound - startRow;
                ignoreWebExceptions = (0 != searchApiResponse.Response.Docs.Count && availableMembers.Count < searchApiResponse.Response.NumFound);
            }

            return availableMembers;
        }

        /// <summary>
        /// Calls Search API to get groups for which user with provided authentication token is a member of.
        /// </summary>
        /// <param name="imsSearchApiUrl">Url of IMS Search API.</param>
        /// <param name="authenticationToken">Authentication token from IMS_Authentication cookie.</param>
        /// <param name="timeout">Timeout period for http request.</param>
        /// <returns>List of groups for which user is a member of.</returns>
        public static List<UserGroup> GetUserGroups(string imsSearchApiUrl, string authenticationToken, int timeout)
        {
            List<UserGroup> groups = new List<UserGroup>();
            try
            {
                string imsSearchApiWithTokenUrl = string.Format("{0}token/IMS/User/select?wt=json&indent=true", imsSearchApiUrl.EndsWith("/") ? imsSearchApiUrl : imsSearchApiUrl + "/");
                SearchApiJsonResponse searchApiResponse = DeserializeResponse(GetResponseStream(imsSearchApiWithTokenUrl, authenticationToken, timeout));
                if (searchApiResponse == null)
                {
                    Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Couldn't deserialize IMS search api response for '{0}' request.", imsSearchApiWithTokenUrl));
                    return groups;
                }

                foreach (SearchApiResponseDoc doc in searchApiResponse.Response.Docs)
                {
                    if (doc.GroupNames == null)
                    {
                        continue;
                    }

                    for (int groupIndex = 0; groupIndex < doc.GroupNames.Count; groupIndex++)
                    {
                        UserGroup group = new UserGroup(doc.GroupNames[groupIndex], doc.GroupIds[groupIndex], doc.IsFederatedGroups[groupIndex]);
                        groups.Add(group);
                    }
                }
            }
            catch (WebException webException)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Web exception occurred: '{0}'.", webException));
            }
            catch (Exception ex)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Exception occurred: '{0}'.", ex));
            }

            return groups;
        }

        #endregion

        #region Helper methods for groups

        /// <summary>
        /// Calls Search API to get all users who are members of provided groups.
        /// </summary>
        /// <param name="imsSearchApiBaseUrl">Url of IMS Search API.</param>
        /// <param name="authenticationToken">Authentication token from IMS_Authentication cookie.</param>
        /// <param name="timeout">Timeout period for http request.</param>
        /// <param name="groupName">Name of the group for which users are obtained.</param>
        /// <returns>List of StsUsers.</returns>
        public static List<StsUser> GetMembersOfGroup(string imsSearchApiBaseUrl, string authenticationToken, int timeout, string groupName)
        {
            List<StsUser> availableMembers;
            try
            {
                string groupSpecificSearchApiUrl = GetUsersInGroupSearchUrl(imsSearchApiBaseUrl, groupName);
                availableMembers = GetUsers(groupSpecificSearchApiUrl, authenticationToken, timeout);
            }
            catch (WebException webException)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Web exception occurred: '{0}'.", webException));
                return null;
            }
            catch (Exception ex)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Exception occurred: '{0}'.", ex));
                return null;
            }

            return availableMembers;
        }

        #endregion

        #region Helper methods for organizations

        /// <summary>
        /// Calls Search API to get groups of the users who are members of provided organization.
        /// </summary>
        /// <param name="imsSearchApiUrl">Url of IMS Search API.</param>
        /// <param name="authenticationToken">Authentication token from IMS_Authentication cookie.</param>
        /// <param name="timeout">Timeout period for http request.</param>
        /// <param name="organizationId">Organization id for which groups are obtained.</param>
        /// <returns>List of groups of the organization's users.</returns>
        public static List<UserGroup> GetGroupsOfOrganization(string imsSearchApiUrl, string authenticationToken, int timeout, string organizationId)
        {
            List<UserGroup> groups = new List<UserGroup>();
            try
            {
                string imsSearchApiWithTokenUrl = string.Format("{0}api/IMS/User/select?q=OrganizationId:\"{1}\"&wt=json&indent=true", imsSearchApiUrl, organizationId);
                SearchApiJsonResponse searchApiResponse = DeserializeResponse(GetResponseStream(imsSearchApiWithTokenUrl, authenticationToken, timeout));
                if (searchApiResponse == null)
                {
                    Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), "Deserialized response is null.");
                    return groups;
                }

                foreach (SearchApiResponseDoc doc in searchApiResponse.Response.Docs)
                {
                    if (doc.GroupNames == null)
                    {
                        continue;
                    }

                    for (int groupIndex = 0; groupIndex < doc.GroupNames.Count; groupIndex++)
                    {
                        UserGroup group = new UserGroup(doc.GroupNames[groupIndex], doc.GroupIds[groupIndex], doc.IsFederatedGroups[groupIndex]);
                        groups.Add(group);
                    }
                }
            }
            catch (WebException webException)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Web exception occurred: '{0}'.", webException));
            }
            catch (Exception ex)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Exception occurred: '{0}'.", ex));
            }

            return groups;
        }

        /// <summary>
        /// Calls Search API to get all users who are members of provided organization.
        /// </summary>
        /// <param name="imsSearchApiBaseUrl">Url of IMS Search API.</param>
        /// <param name="authenticationToken">Authentication token from IMS_Authentication cookie.</param>
        /// <param name="timeout">Timeout period for http request.</param>
        /// <param name="organizationId">Organization id for which users are obtained.</param>
        /// <returns>List of StsUsers.</returns>
        public static List<StsUser> GetUsersOfOrganization(string imsSearchApiBaseUrl, string authenticationToken, int timeout, string organizationId)
        {
            List<StsUser> availableMembers;
            try
            {
                string orgSpecificSearchApiUrl = GetUsersInOrganizationSearchUrl(imsSearchApiBaseUrl, organizationId);
                availableMembers = GetUsers(orgSpecificSearchApiUrl, authenticationToken, timeout);
            }
            catch (WebException webException)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Web exception occurred: '{0}'.", webException));
                return null;
            }
            catch (Exception ex)
            {
                Log.Debug("pwise.security.sts", typeof(ImsSearchApiProvider), string.Format("Exception occurred: '{0}'.", ex));
                return null;
            }

            return availableMembers;
        }

        #endregion
    }
}
