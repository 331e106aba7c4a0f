/*
 * Wraps a project file-sharing web service in static helpers that build repository URLs, send JSON
 * requests and turn the replies into status codes, booleans or typed file and folder objects.
 * Initialise must run before anything else: it starts two asynchronous URL lookups, and every
 * request and portal-link method blocks on their results. Every service call goes through
 * SendRequest, which uses SendRequestOnce and, on a 401, clears the cached token and retries once.
 * The token and user agent are cached in static fields shared by all callers. Creating or updating
 * file content takes three steps: get an upload URL, upload the local file inside a separately
 * loaded app domain, then confirm with a second request.
 */
using Bentley.Connect.Client.API.V1;
using PWAssemblyHosting;
using PwdiProjectPresentation.ConnectClient;
using static PwdiProjectPresentation.Messages.Ump;
using PwdiProjectPresentation.Utils;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;

namespace PwdiProjectPresentation.ProjectShare
{
    public class ProjectShareAPI
    {
        /// <summary>
        /// Cached delegate token, filled lazily by Token; setting it to null makes the next Token
        /// read fetch a new one.
        /// </summary>
        private static string _token;
        private static string _userAgent;

        /// <summary>
        /// Null until Initialise runs; reading .Result blocks until the lookup finishes.
        /// </summary>
        private static Task<string> ServiceUrl { get; set; }

        private static Task<string> SharePortalUrl { get; set; }

        /// <summary>
        /// A null buddyCode sends region 1, so Initialise(null) and Initialise(1) resolve the same
        /// URLs.
        /// </summary>
        public static void Initialise(int? buddyCode)
        {
            ServiceUrl = ConnectServicesUtils.GetUriByBuddi(
                $"{ConnectServicesUtils.BuddiUrl}/WebService/GetUrl?url={"ProjectShare.Url"}&region={(buddyCode != null ? buddyCode.Value : 1)}");            
            SharePortalUrl = ConnectServicesUtils.GetUriByBuddi(
                $"{ConnectServicesUtils.BuddiUrl}/WebService/GetUrl?url={"ProjectSharedFederatedUI.URL"}&region={(buddyCode != null ? buddyCode.Value : 1)}");
        }

        /// <summary>
        /// The parts are joined with no separator after the portal URL, so that URL has to end with
        /// one: portal "P/", project "a" and folder "b" give "P/a/b".
        /// </summary>
        public static string GetPortalFolderUrl(string projectId, string fodlerId)
        {
            return $"{SharePortalUrl.Result}{projectId}/{fodlerId}";
        }

        public static string GetPortalFileUrl(string projectId, string fodlerId, string fileId)
        {
            return $"{SharePortalUrl.Result}{projectId}/{fodlerId}/{fileId}";
        }

        static ProjectShareAPI()
        {
        }

        /// <summary>
        /// The first read asks the connect client for a token scoped to the resolved service URL,
        /// so it also waits on ServiceUrl.
        /// </summary>
        private static string Token
        {
            get
            {
                if (_token == null)
                {
                    _token = ConnectClient.ConnectClient.Instance.GetSerializedDelegateSecurityToken(ServiceUrl.Result);
                }
                return _token;
            }
        }

        private static string UserAgent
        {
            get
            {
                if (_userAgent == null)
                {
                    var assemblyName = typeof(ProjectShareAPI).Assembly.GetName();
                    var ver = assemblyName.Version;
                    _userAgent =
                        string.Format("Revit Integration {0}", ver);
                }
                return _userAgent;
            }
        }

        /// <summary>
        /// Only a 401 is retried, and only once; the second response is returned whatever its
        /// status.
        /// </summary>
        public static ServiceResponse SendRequest(string url, string stringData = null, string method = "POST")
        {
            var response = SendRequestOnce(url, stringData, method);
            if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                // Clearing the token makes the retry's Token read fetch a new token instead of
                // resending the rejected one.
                _token = null;
                response = SendRequestOnce(url, stringData, method);
            }
            return response;
        }

        /// <summary>
        /// Builds the request, writes the optional JSON body, logs it, and maps both normal and
        /// error replies into a ServiceResponse with status, ETag and body text.
        /// </summary>
        public static ServiceResponse SendRequestOnce(string url, string stringData = null, string method = "POST")
        {
            // url is relative to the service root, for example "v2.4/repositories/...".
            var endpoint = ServiceUrl.Result + "/" + url;

            HttpWebRequest request;
            try
            {
                request = (HttpWebRequest)WebRequest.Create(endpoint);
            }
            catch (UriFormatException)
            {
                // A malformed endpoint is reported as 400 without any network call, and the ETag
                // field carries the endpoint string back to the caller.
                return new ServiceResponse {StatusCode = HttpStatusCode.BadRequest, ETag = endpoint};
            }
            request.Method = method;
            request.ContentType = "application/json";
            request.UserAgent = UserAgent;
            // Reading Token here may trigger a token fetch when none is cached.
            request.Headers.Add("Authorization", "Token " + Token);
            request.Accept = "*/*";

            HttpWebResponse webResponse;

            // The body is encoded as UTF-8 without a byte-order mark, and ContentLength counts
            // bytes, not characters: "é" adds 2.
            if (stringData != null)
            {
                var byteArray = new System.Text.UTF8Encoding(false).GetBytes(stringData);
                request.ContentLength = byteArray.Length;
                using (var dataStream = request.GetRequestStream())
                {
                    dataStream.Write(byteArray, 0, byteArray.Length);
                }
            }
            else
            {
                // Bodyless requests, such as the GETs, declare a zero length explicitly.
                request.ContentLength = 0;
            }

            Provider.WriteInfo(string.Format("SEND {0}:{1}", method, endpoint), false);
            try
            {
                // GetResponse throws WebException on non-success statuses; the catch recovers the
                // server's response so error codes still reach the caller.
                webResponse = (HttpWebResponse) request.GetResponse();
            }
            catch (WebException e)
            {
                webResponse = e.Response as HttpWebResponse;
                if (webResponse == null)
                {
                    // With no HTTP response at all, a timeout becomes 408 and any other failure
                    // becomes 500; no body or ETag is set.
                    return new ServiceResponse
                    {
                        StatusCode =
                            e.Status == WebExceptionStatus.Timeout ? HttpStatusCode.RequestTimeout : HttpStatusCode.InternalServerError
                    };
                }
                // A 500 or 401 drops the cached token, so the next call, including SendRequest's
                // retry, gets a new one.
                if (webResponse.StatusCode == HttpStatusCode.InternalServerError ||
                    webResponse.StatusCode == HttpStatusCode.Unauthorized)
                {
                    _token = null;
                }
            }
            
            Provider.WriteInfo(string.Format("RESPONSE:{0}", webResponse.StatusCode), false);
            var response = new ServiceResponse
            {
                StatusCode = webResponse.StatusCode,
                ETag = webResponse.Headers["ETag"]
            };

            // The body is read fully and wrapped in an already-completed task; if reading fails,
            // ResponseString is left null instead of throwing.
            var webStream = webResponse.GetResponseStream();
            try
            {
                using (var responseReader = new StreamReader(webStream))
                {
                    response.ResponseString = Task.FromResult(responseReader.ReadToEnd());
                }
            }
            catch
            {
                response.ResponseString = null;
            }
            return response;
        }


        /// <summary>
        /// Any non-OK status, an empty result or a null Locked value counts as unlocked.
        /// </summary>
        public static bool IsLocked(string connectProjectId, string fileId)
        {
            var response = SendRequest(
                $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{fileId}",
                method: "GET");
            if (response.StatusCode != HttpStatusCode.OK)
                return false;
            var instance = response.Instances.FirstOrDefault();
            if (instance == null)
                return false;
            var locked = instance.properties["Locked"];
            if (locked == null)
                return false;
            return (bool)locked;
        }

        /// <summary>
        /// Returns "" when the request fails, the file is absent or it is not locked; otherwise
        /// ModifiedBy is read as the lock holder, which is null if that value is not a string.
        /// </summary>
        public static string LockedBy(string connectProjectId, string fileId)
        {
            var response = SendRequest(
                $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{fileId}",
                method: "GET");
            if (response.StatusCode != HttpStatusCode.OK)
                return "";
            var instance = response.Instances.FirstOrDefault();
            if (instance == null)
                return "";
            var locked = instance.properties["Locked"];
            if (locked == null)
                return "";
            if (!(bool)locked)
                return "";
            return instance.properties["ModifiedBy"] as string;
        }


        /// <summary>
        /// Sends only the Locked flag. A 200 reply whose changed instance still shows the file
        /// unlocked is reported as 304 NotModified.
        /// </summary>
        public static HttpStatusCode Lock(string connectProjectId, string fileId)
        {
            var file = new PsFile(fileId) { Locked = true };
            var response = SendRequest(
                $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{fileId}", file.AsJson());
            if (response.StatusCode != HttpStatusCode.OK)
                return response.StatusCode;
            if (!(bool)response.ChangedInstance.instanceAfterChange.properties["Locked"])
                return HttpStatusCode.NotModified;
            return HttpStatusCode.OK;
        }

        /// <summary>
        /// Only CustomProperties is set on the outgoing file, and the raw status is returned
        /// without checking the changed instance.
        /// </summary>
        public static HttpStatusCode UpdateCustomProperties(string connectProjectId, string fileId,
            List<CustomProperty> properties)
        {
            var file = new PsFile(fileId)
            {
                CustomProperties = properties
            };
            var response =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{fileId}",
                    file.AsJson());
            return response.StatusCode;
        }

        /// <summary>
        /// The size is sent only when given, so it can be updated together with the unlock. An OK
        /// reply that still shows the file locked becomes 304.
        /// </summary>
        public static HttpStatusCode UnLock(string connectProjectId, string fileId, long? fileSize = null)
        {
            var file = new PsFile(fileId) { Locked = false };
            if (fileSize != null)
                file.Size = (long)fileSize;
            var response =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{fileId}",
                    file.AsJson());
            if (response.StatusCode != HttpStatusCode.OK)
                return response.StatusCode;
            if ((bool)response.ChangedInstance.instanceAfterChange.properties["Locked"])
                return HttpStatusCode.NotModified;
            return HttpStatusCode.OK;
        }

        /// <summary>
        /// Asks for a write access key, uploads the local file to that key's Url, then confirms the
        /// upload. A missing key, a non-Write permission or a missing Url give 403; a failed upload
        /// or confirmation gives 304.
        /// </summary>
        public static HttpStatusCode UpdateFile(string connectProjectId, string fileId, string filePath)
        {
            var updateFileAccessResponse = SendRequest(
                $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{fileId}/FileAccess.FileAccessKey/?$filter=Permissions+eq+'Write'",
                method: "GET");
            if (updateFileAccessResponse.StatusCode != HttpStatusCode.OK)
                return updateFileAccessResponse.StatusCode;
            var fileKey = updateFileAccessResponse.Instances.FirstOrDefault();
            if (fileKey == null)
                return HttpStatusCode.Forbidden;
            // The query already filters on Write, but the returned key is still checked before it
            // is used.
            if ((fileKey.properties["Permissions"] as string) != "Write")
                return HttpStatusCode.Forbidden;
            var accessUri = fileKey.properties["Url"] as string;
            if (accessUri == null)
                return HttpStatusCode.Forbidden;
            try
            {
                // The upload runs on a task, and Wait blocks until it ends. Any exception inside
                // it comes out of Wait and is caught below.
                Task.Factory.StartNew(() =>
                {
                    var domainManager = new PWAppDomainManager();
                    var wrapperDomainName = domainManager.Load("AzureWrapperDomain", "RalneVio.Storage.Blobs.Wrapper.dll.config");
                    var proxyString = domainManager.CreateProxy(wrapperDomainName,
                        "RalneVio.Storage.Blobs.Wrapper.dll",
                        "RalneVio.Storage.Blobs.Wrapper.BlobsWrapper");
                    domainManager.Invoke(wrapperDomainName, proxyString, "Upload", new object[] { accessUri, filePath });
                }).Wait();
            }
            catch
            {
                return HttpStatusCode.NotModified;
            }
            // The confirmation is a POST with no body, addressed by the access key's instance id.
            var updateConfirmationResult =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/FileAccess/FileAccessKey/{fileKey.instanceId}/UploadConfirmation");
            // && binds tighter than ||, so this reads as (not 200 and not 201) or change is not
            // "Created". A 200 whose change is "Modified" still yields 304.
            if (updateConfirmationResult.StatusCode != HttpStatusCode.OK &&
                updateConfirmationResult.StatusCode != HttpStatusCode.Created ||
                updateConfirmationResult.ChangedInstance.change != "Created")
                return HttpStatusCode.NotModified;
            return HttpStatusCode.OK;
        }

        public static bool FileExist(string connectProjectId, string fileId)
        {
            return GetFile(connectProjectId, fileId) != null;
        }

        /// <summary>
        /// Filters the file collection by id and checks that the first match carries the same id;
        /// anything else yields null.
        /// </summary>
        public static PsFile GetFile(string connectProjectId, string fileId)
        {
            var response = SendRequest(
                $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File?$filter=$id eq '{fileId}'", method: "GET");
            if (response.StatusCode != HttpStatusCode.OK)
                return null;
            var instances = response.Instances;
            var instance  = instances.FirstOrDefault();
            if (instance == null || instance.instanceId != fileId)
                return null;
            return new PsFile(instance);
        }

        /// <summary>
        /// Exists only when the filter returns exactly one instance and its id matches.
        /// </summary>
        public static bool FolderExist(string connectProjectId, string folderId)
        {
            var response = SendRequest(
                $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/Folder?$filter=$id eq '{folderId}'", method: "GET");
            if (response.StatusCode != HttpStatusCode.OK)
                return false;
            var instances = response.Instances.ToList();
            return instances.Count == 1 && instances[0].instanceId == folderId;
        }

        /// <summary>
        /// The root folder is created with the project id as its own instance id.
        /// </summary>
        public static HttpStatusCode CreateRootFolder(string connectProjectId)
        {
            var psFolder = new PsFolder(connectProjectId, true);
            var result =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/Folder",
                    psFolder.AsJson());
            return result.StatusCode;
        }

        /// <summary>
        /// Creates the file record with FileExists false, uploads the local bytes to the record's
        /// AccessUrl, then flags FileExists true. The local size comes from FileInfo, which throws
        /// if the path does not exist.
        /// </summary>
        public static HttpStatusCode CreateFile(string connectProjectId, string fileName, string folderId, string filePath, out PsFile file)
        {
            FileInfo fi = new FileInfo(filePath);
            long size = fi.Length;
            var psFile = new PsFile(fileName, size, folderId);
            var createFileResult = SendRequest($"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File", psFile.AsJson());
            // Cleared before the status check so that a failed create leaves the out value null.
            // After a successful create, a failed upload returns 304 with file still set.
            file = null;
            if (createFileResult.StatusCode != HttpStatusCode.OK &&
                createFileResult.StatusCode != HttpStatusCode.Created)
                return createFileResult.StatusCode;
            file = new PsFile(createFileResult.ChangedInstance.instanceAfterChange);
            try
            {
                Task.Factory.StartNew(url =>
                {
                    var domainManager = new PWAppDomainManager();
                    var wrapperDomainName = domainManager.Load("AzureWrapperDomain", "RalneVio.Storage.Blobs.Wrapper.dll.config");
                    var proxyString = domainManager.CreateProxy(wrapperDomainName,
                        "RalneVio.Storage.Blobs.Wrapper.dll", "RalneVio.Storage.Blobs.Wrapper.BlobsWrapper");
                    domainManager.Invoke(wrapperDomainName, proxyString, "Upload", new [] { url , filePath });
                }, file.AccessUrl).Wait();
            }
            catch
            {
                return HttpStatusCode.NotModified;
            }
            // The last request's status is what the caller gets, so a successful upload can still
            // return a failure from this flag update.
            var updateFileApproveResult = new PsFile(file.InstanceId) { FileExists = true };
            createFileResult =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{file.InstanceId}", updateFileApproveResult.AsJson());
            return createFileResult.StatusCode;
        }

        /// <summary>
        /// folder is set only on 200 or 201, from the server's copy of the new instance, which
        /// includes its assigned id.
        /// </summary>
        public static HttpStatusCode CreateFolder(string connectProjectId, string folderName, string folderId, out PsFolder folder, string description = null)
        {
            var psFolder = new PsFolder(folderName, folderId);
            if (description != null)
                psFolder.Description = description;
            var result =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/Folder",
                    psFolder.AsJson());
            folder = null;
            if (result.StatusCode != HttpStatusCode.OK && result.StatusCode != HttpStatusCode.Created)
                return result.StatusCode;
            folder = new PsFolder(result.ChangedInstance.instanceAfterChange);
            return result.StatusCode;
        }

        /// <summary>
        /// Sends the new Name, and the description only when one is given, against the existing
        /// folder id.
        /// </summary>
        public static HttpStatusCode RenameFolder(string connectProjectId, string folderName, string folderId, string description = null)
        {
            var psFolder = new PsFolder(folderId){Name = folderName };
            if (description != null)
                psFolder.Description = description;
            var result =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/Folder/{folderId}",
                    psFolder.AsJson());
            if (result.StatusCode != HttpStatusCode.OK)
            {
                return result.StatusCode;
            }
            return result.StatusCode;
        }

        /// <summary>
        /// On failure the list is empty and status holds the code, so callers can tell an empty
        /// folder from a failed request.
        /// </summary>
        public static List<PsFile> GetFiles(string connectProjectId, string folderId, out HttpStatusCode status)
        {
            var result = SendRequest($"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File?$filter=FolderHasContent-backward-Folder.$id+eq+'{folderId}'", method:"GET");
            status = result.StatusCode;
            if (result.StatusCode != HttpStatusCode.OK)
                return new List<PsFile>();
            return result.Instances.Select(instance => new PsFile(instance)).ToList();
        }

        /// <summary>
        /// Lists direct subfolders through the backward FolderHasContent relation, with the same
        /// empty-list-on-failure rule as GetFiles.
        /// </summary>
        public static List<PsFolder> GetFolders(string connectProjectId, string folderId, out HttpStatusCode status)
        {
            var result =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/Folder?$filter=FolderHasContent-backward-Folder.$id+eq+'{folderId}'",
                    method: "GET");
            status = result.StatusCode;
            if (result.StatusCode != HttpStatusCode.OK)
                return new List<PsFolder>();
            return result.Instances.Select(instance => new PsFolder(instance)).ToList();
        }

        /// <summary>
        /// Deletion is not an HTTP DELETE: it POSTs the file's bare instance with an IsDeleted
        /// custom option.
        /// </summary>
        public static HttpStatusCode DeleteFile(string connectProjectId, string fileId)
        {

            var request = new Request
            {
                instance = new PsFile(fileId).Instance,
                requestOptions =
                    new RequestOptions
                    {
                        CustomOptions = new Dictionary<string, object>
                        {
                            {"IsDeleted", true}
                        }
                    }
            };
            var result =
                SendRequest(
                    $"v2.4/repositories/BentleyCONNECT.ProjectShareV2--{connectProjectId}/ProjectShare/File/{fileId}",
                    request.AsJson());
            return result.StatusCode;
        }
    }
}
