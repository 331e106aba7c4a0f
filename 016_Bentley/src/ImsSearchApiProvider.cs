/*
 * Fetches user records from a search API over HTTP and turns them into StsUser objects. The URL
 * builders make a select query filtered by group name or organization id. GetUsers then adds
 * paging parameters and reads the results page by page through GetResponseStream and
 * DeserializeResponse.
 */
using System.Net;
using System.Text;
using System.Collections.Generic;
using System;
using System.IO;

namespace Bentley
{
	public partial class ImsSearchApiProvider
	{
		

		
		/// <summary>
		/// Sends a GET request with the token under the SAML Authorization scheme.
		/// HttpWebRequest.Timeout is in milliseconds, and GetResponse throws WebException on HTTP
		/// error statuses.
		/// </summary>
		private static Stream GetResponseStream(string imsSearchApiUrl, string authenticationToken, int timeout)
		{
			HttpWebRequest req = (HttpWebRequest)WebRequest.Create(imsSearchApiUrl);
			
			req.Method = "GET";
			req.ContentType = "application/json";
			req.Headers.Add(HttpRequestHeader.Authorization, String.Format("SAML {0}", authenticationToken));
			req.Timeout = timeout;
			
			WebResponse res = req.GetResponse();
			
			if (null == res)
			{
				return null;
			}
			
			return res.GetResponseStream();
			
		}
		
		private static string GetUsersInGroupSearchUrl(string imsSearchApiUrl, string groupFilter)
		{
			StringBuilder searchUrl = new StringBuilder();
			string baseUrl;
			
			if (imsSearchApiUrl.EndsWith("/"))
			{
				baseUrl = imsSearchApiUrl;
			}
			else
			{
				baseUrl = String.Concat(imsSearchApiUrl, "/");
			}
			
			// A slash is added only when it is missing, so a base with or without one gives the
			// same path. The group name is quoted inside the filter query.
			searchUrl.AppendFormat("{0}api/IMS/User/select?wt=json&indent=true&fq=GroupName:\"{1}\"", baseUrl, groupFilter);

			return searchUrl.ToString();
		}
		
		private static string GetUsersInOrganizationSearchUrl(string imsSearchApiUrl, string organizationId)
		{
			StringBuilder searchUrl = new StringBuilder();
			string baseUrl;
			
			if (imsSearchApiUrl.EndsWith("/"))
			{
				baseUrl = imsSearchApiUrl;
			}
			else
			{
				baseUrl = String.Concat(imsSearchApiUrl, "/");
			}
			
			searchUrl.AppendFormat("{0}api/IMS/User/select?&wt=json&indent=true", baseUrl);
			
			// With no organization id, no q clause is added and the query is unfiltered.
			if(false == String.IsNullOrEmpty(organizationId))
			{
				searchUrl.AppendFormat("&q=OrganizationId:\"{0}\"", organizationId);
			}
			
			return searchUrl.ToString();
		}
		
		/// <summary>
		/// Drops one trailing ampersand, then adds start only when it is non-negative and rows only
		/// when it is positive. For example, start 0 with rows -1 appends just &amp;start=0.
		/// </summary>
		private static string AppendRowsToSearchUrl(string imsSearchApiUrl, int startRow, int rowsToDisplay)
		{
			StringBuilder appendUrl = new StringBuilder(imsSearchApiUrl);
			
			if(imsSearchApiUrl.EndsWith("&"))
			{
				appendUrl.Remove(imsSearchApiUrl.Length - 1, 1);
			}
			
			if(0 <= startRow)
			{
				appendUrl.AppendFormat("&start={0}", startRow);
			}
			
			if(0 < rowsToDisplay)
			{
				appendUrl.AppendFormat("&rows={0}", rowsToDisplay);
			}
			
			return appendUrl.ToString();
		}
		
		private static List<StsUser> GetUsers(string imsSearchApiUrl, string authenticationToken, int timeout)
		{
			List<StsUser> users = new List<StsUser>();
			SearchApiResponseDoc usrs;
			StsUser newUser;
			
			int startIndex = 0;
			// A value of -1 leaves out the rows parameter on the first request, so the first page
			// size is left to the server.
			const int maxRows = -1;
			int rowsRetrieved = maxRows;
			SearchApiJsonResponse response;
			
			do
			{
				response = DeserializeResponse(
					GetResponseStream(AppendRowsToSearchUrl(imsSearchApiUrl, startIndex, rowsRetrieved), authenticationToken, timeout)
					);
					
				if(null == response)
				{
					break;
				}
				foreach (SearchApiResponseDoc usr in response.Response.Docs)
				{
					usrs = usr;

					newUser = new StsUser();
					newUser.Email = usrs.Email;
					newUser.FirstName = usrs.FirstName;
					newUser.LastName = usrs.LastName;
					newUser.OrganizationId = usrs.OrganizationId;
					newUser.OrganizationName = usrs.OrganizationName;
					newUser.UserId = usrs.UserId;

					if (null != usrs.GroupNames)
					{
						// GroupIds and IsFederatedGroups are read at the same index as GroupNames,
						// so they must be at least as long.
						for (int i = 0; i < usrs.GroupNames.Count; i++)
						{
							UserGroup grp = new UserGroup(usrs.GroupNames[i], usrs.GroupIds[i], usrs.IsFederatedGroups[i]);
							newUser.GroupName.Add(grp);
						}
					}
					
					users.Add(newUser);
				}
				
				// Each later request asks for all remaining rows. With NumFound 25 and a first
				// page of 10, the next call uses start 10 and rows 15.
				startIndex = response.Response.Docs.Count + startIndex;
				rowsRetrieved = response.Response.NumFound - startIndex;
				
				// Stops on an empty page or once the collected count reaches the reported total. A
				// null response above returns the users gathered so far.
				if (0 == response.Response.Docs.Count || users.Count >= response.Response.NumFound)
				{
					break;
				}
						
			} while (true);
			
			return users;
		}
	}
}
