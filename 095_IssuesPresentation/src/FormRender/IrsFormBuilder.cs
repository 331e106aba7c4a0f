/*
 * Builds a local HTML page that renders one issue form. The constructor starts two background
 * tasks: fetching the project's users, and rebuilding a renderer folder under the temp directory
 * from embedded scripts, styles and icons plus a downloaded renderer zip. BuildFormPage waits for
 * that rebuild and starts parallel downloads of the images and list groups named in the form
 * definition XML. It then fills the placeholders of an embedded HTML template with JSON for the
 * workflow, form definition, issue, users and list groups, and writes issueForm.html into the
 * folder. It waits for the image writes before returning that file's path.
 */
using IssuesProvider;
using IssuesProvider.IrsModel;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using System.Xml;

namespace IssuesPresentation.FormRender
{
    public class IrsFormBuilder
    {
        /// <summary>
        /// Prepended by EncodeURL so Uri can parse a relative URL as absolute, then removed again
        /// from the result.
        /// </summary>
        const string DummyHttpPrefix = "http://srv";
        const long BUFFER_SIZE = 4096;

        /// <summary>
        /// Both are filled by UpdateUsers just before BuildFormPage substitutes them into the
        /// template.
        /// </summary>
        string _currentUserJson;
        string _allProjectUsers;

        private IrsProject _project;
        /// <summary>
        /// Every instance computes the same path, so instances share one folder.
        /// </summary>
        string _rendererPath = Path.Combine(Path.GetTempPath(), "irsrender");

        Task<IsrResponse> _users;
        Task _updateRenderer;

        public IrsFormBuilder(IrsProject project)
        {
            _project = project;

            // Runs in the background. The Users property blocks until it finishes.
            _users = Task.Factory.StartNew(() => IrsClient.GetUsersByProject(_project));

            // BuildFormPage waits for this before writing anything into the folder.
            _updateRenderer = Task.Factory.StartNew(() => UpdateFormRenderer());
        }

        /// <summary>
        /// Blocks on the fetch task. A failed fetch is rethrown here wrapped in an
        /// AggregateException.
        /// </summary>
        private IsrResponse Users { get { return _users.Result; } }

        /// <summary>
        /// Matches the current display name against project members that are not roles. The name is
        /// split on spaces into given name and surname, so "Ann Lee Smith" gives "Ann" and "Lee".
        /// With no match, Id and Email are empty and the names come from the display string. The
        /// result is a JavaScript object literal with unquoted keys.
        /// </summary>
        private void UpdateUsers()
        {
            string currentUser = IrsClient.SessionProvider.CurrentUserDisplay;
            _allProjectUsers = Users.Instances.Where(i => i.IsProjectMember).AsJson();
            var projectMember = Users.Instances.Where(i => i.IsProjectMember).Select(i => i.ProjectMember).FirstOrDefault(pm => !pm.IsRole && pm.Name == currentUser);
            string[] names = (null != projectMember ? projectMember.Name : currentUser).Split(' ');
            JavaScriptSerializer ser = new JavaScriptSerializer();
            _currentUserJson = String.Format("{{Id: {0}, GivenName : {1}, SurName : {2}, UserEmail : {3}, UserName : {4}}}",
                ser.Serialize(projectMember != null ? projectMember.UserId : ""), ser.Serialize(names[0]), ser.Serialize(names.Length > 1 ? names[1] : ""), ser.Serialize(projectMember != null ? projectMember.Email : ""), ser.Serialize(currentUser));
        }

        /// <summary>
        /// Downloads the file and stores it in the renderer folder under its id. Any failure is
        /// logged and yields null.
        /// </summary>
        public string GetImagePath(string imageId)
        {
            try
            {
                var im = IrsClient.GetFile(_project, imageId);
                string imPath = GetRendererFilePath(imageId);
                File.WriteAllBytes(imPath, im.File);
                return imPath;
            }
            catch (Exception exc)
            {
                IrsClient.MsgProvider.LogMessage("", LogSeverity.Error, false, exc);
                return null;
            }
        }

        public string BuildFormPage(FormDefinition definition, Issue issue, IssueClass issClass, bool redefineStates)
        {
            // The rebuild deletes the folder's files, so images written before it finished could
            // be removed.
            Task.WaitAll(_updateRenderer);
            Dictionary<string, Task<bool>> _readyTasks = new Dictionary<string, Task<bool>>();
            // Starts one download per distinct, non-empty FileId. Repeated ids are skipped through
            // the dictionary keys.
            foreach (XmlElement fileIdNode in definition.DefinitionXml.SelectNodes(".//Image/FileId"))
            {
                var fileId = fileIdNode.InnerText;
                if (String.IsNullOrEmpty(fileId))
                    continue;

                if (_readyTasks.ContainsKey(fileId))
                    continue;
                // fileId is declared inside the loop, so each task captures its own value.
                _readyTasks.Add(fileId, Task.Factory.StartNew(() =>
                {
                    string imPath = GetRendererFilePath(fileId);
                    var im = IrsClient.GetFile(_project, fileId);
                    File.WriteAllBytes(imPath, im.File);
                    return true;
                }));
            }

            Dictionary<string, Task<IsrResponse>> _listTasks = new Dictionary<string, Task<IsrResponse>>();
            foreach (XmlElement listIdNode in definition.DefinitionXml.SelectNodes(".//ListItems"))
            {
                // The group id follows the first '|', e.g. "@ListGroup|42" gives "42". Text
                // without a '|' makes the index throw.
                if (listIdNode.InnerText.StartsWith("@ListGroup"))
                {
                    var listId = listIdNode.InnerText.Split('|')[1];
                    if (_listTasks.ContainsKey(listId))
                        continue;
                    _listTasks.Add(listId, Task.Factory.StartNew(() => IrsClient.GetListGroups(_project, listId)));
                }
            }

            string res;
            // Placeholders are filled with string.Replace, which substitutes every occurrence of
            // each token.
            using (var stream = this.GetType().Assembly.GetManifestResourceStream("IssuesPresentation.FormRender.FormTemplate.html"))
            using (var strReader = new StreamReader(stream))
            {
                res = strReader.ReadToEnd();
            }

            Workflow wf = _project.GetWorkflowByClass(issClass);

            res = res.Replace("{workflowDefinition}", wf != null ? wf.AsJsonList() : "{instances:[]}");
            // Passing null when redefineStates is false returns the definition string unchanged.
            var formDef = RedefineStatusList(definition.DefinitionString, redefineStates ? wf : null);
            var iss = issue.AsJsonListForRender();
            res = res.Replace("{formDefinition}", formDef);
            res = res.Replace("{Instance}", iss);


            // Blocks here until the user fetch started in the constructor completes.
            UpdateUsers();
            res = res.Replace("{ProjectUsers}", _allProjectUsers);
            res = res.Replace("{currentUser}", _currentUserJson);

            // Lists every requested image id even though writes may still be running. They are
            // awaited before returning.
            res = res.Replace("{readyImageArray}", new JavaScriptSerializer().Serialize(_readyTasks.Keys.ToArray()));
            res = res.Replace("{cmdResultInProgressToken}", "'...'");

            // ResponseString is itself a task, so .Result below may block further.
            Task.WaitAll(_listTasks.Values.ToArray());
            // For groups "7" and "9" this yields "var group0=...;\nvar group1=...;\n" and {"7":
            // group0,"9": group1}.
            int cnt = 0;
            string groupsScript = "";
            string groupsDict = "{";
            foreach (var group in _listTasks)
            {
                if (cnt != 0)
                    groupsDict += ",";
                groupsScript += String.Format("var group{0}={1};\n", cnt, group.Value.Result.ResponseString.Result);
                groupsDict += String.Format("\"{0}\": group{1}", group.Key, cnt);
                ++cnt;
            }
            groupsDict += "}";
            res = res.Replace("{listGroupsDefinition}", groupsScript);
            res = res.Replace("{listGroupsDictionary}", groupsDict);

            // Overwritten on each call.
            string fileName = Path.Combine(_rendererPath, "issueForm.html");
            File.WriteAllText(fileName, res);

            // waiting for all the data files to be written
            Task.WaitAll(_readyTasks.Values.ToArray());

            return fileName;
        }

        internal static string EncodeURL(string relativeUrl) // convert it to absolute first, then do escaping
        {
            Uri absoluteUri = new Uri(DummyHttpPrefix + relativeUrl);

            // Replace strips every occurrence of the prefix string, not only the leading one.
            string encoded = absoluteUri.ToString().Replace(DummyHttpPrefix, "");

            return encoded;
        }

        private string GetRendererFilePath(string fileName)
        {
            // The trailing separator keeps a sibling such as "irsrender2" from passing the prefix
            // check below.
            string basePath = Path.GetFullPath(_rendererPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            // GetFullPath collapses "..", so a name like "../x" resolves outside the folder and is
            // rejected. The comparison ignores case.
            string fullPath = Path.GetFullPath(Path.Combine(basePath, fileName));
            if (!fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("File name must refer to a file inside the renderer folder.", "fileName");
            return fullPath;
        }

        void CopyResource(string toFolder, string resourceFileName)
        {
            string fileName = Path.Combine(toFolder, resourceFileName);
            // Resource names are the namespace prefix plus the file name. File.Create overwrites
            // an existing copy.
            using (var stream = this.GetType().Assembly.GetManifestResourceStream("IssuesPresentation.FormRender." + resourceFileName))
            using (var fileStream = File.Create(fileName))
            {
                stream.CopyTo(fileStream);
            }
        }

        public void UpdateFormRenderer()
        {
            // CreateDirectory does nothing if the folder exists. Only top-level files are deleted,
            // and subfolders other than images are kept.
            Directory.CreateDirectory(_rendererPath);
            foreach (var file in Directory.GetFiles(_rendererPath))
                File.Delete(file);
            CopyResource(_rendererPath, "jquery-3.3.1.min.js");
            CopyResource(_rendererPath, "style.css");
            CopyResource(_rendererPath, "jquery-ui.min.css");
            CopyResource(_rendererPath, "jquery-ui.min.js");

            string imagesPath = Path.Combine(_rendererPath, "images");
            Directory.CreateDirectory(imagesPath);
            foreach (var file in Directory.GetFiles(imagesPath))
                File.Delete(file);
            CopyResource(imagesPath, "ui-icons_444444_256x240.png");
            CopyResource(imagesPath, "ui-icons_555555_256x240.png");
            CopyResource(imagesPath, "ui-icons_777620_256x240.png");
            CopyResource(imagesPath, "ui-icons_777777_256x240.png");
            CopyResource(imagesPath, "ui-icons_cc0000_256x240.png");
            CopyResource(imagesPath, "ui-icons_ffffff_256x240.png");

            var zipPath = Path.Combine(_rendererPath, "renderer.zip");
            // The zip is written next to the extracted files and stays there. ExtractToDirectory
            // does not overwrite files, so extraction relies on the clearing above.
            File.WriteAllBytes(zipPath, IrsClient.GetRenderer(_project).File);
            ZipFile.ExtractToDirectory(zipPath, _rendererPath);
        }

        // this method is to support temporary workaround to force filtering of states by workflow defined in the workflow
        private string RedefineStatusList(string jsFormDef, Workflow wf)
        {
            // With no workflow the definition passes through untouched.
            if (null == wf)
                return jsFormDef;
            // Each state name is wrapped in double quotes and the names are joined by commas.
            var list = String.Join(",", wf.States.Select(s => String.Format("\"{0}\"", s.Name))); // "Open","Assigned","Solved","Verified","Closed"

            JavaScriptSerializer ser = new JavaScriptSerializer();
            // JavaScriptSerializer turns JSON objects into dictionaries and arrays into ArrayList,
            // which FindStatusLists relies on.
            Dictionary<string, object> dict = ser.Deserialize<Dictionary<string, object>>(jsFormDef);

            List<Dictionary<string, object>> statusControls = FindStatusLists(dict); // "ListItems":["Open","Assigned","Closed"]
            // The assigned value is a string, so Serialize emits ListItems as a quoted string
            // rather than an array.
            foreach (var statusList in statusControls)
                if (null != statusList)
                    statusList["ListItems"] = "[" + list + "]";
            return ser.Serialize(dict);
        }

        /// <summary>
        /// Returns, depth first, each status-bound SelectList dictionary found among the values of
        /// dict and their descendants.
        /// </summary>
        List<Dictionary<string, object>> FindStatusLists(Dictionary<string, object> dict)
        {
            var res = new List<Dictionary<string, object>>();
            // Only values that are objects are inspected. Top-level arrays and scalars are
            // skipped.
            foreach (object v in dict.Values)
            {
                var valDic = v as Dictionary<string, object>;
                if (null == valDic)
                    continue;
                if (valDic.ContainsKey("Binding") && valDic["Binding"] as string == "Status" && // is it list with status binding
                    valDic.ContainsKey("Type") && valDic["Type"] as string == "SelectList") // and not listview
                {
                    res.Add(valDic);
                    continue;
                }

                // Controls bound to anything other than Status are not descended into. Unbound
                // ones and empty bindings are.
                if (valDic.ContainsKey("Binding") && "Status" != valDic["Binding"] as string && !String.IsNullOrEmpty(valDic["Binding"] as string))
                    continue;
                object children;
                // Only the first key present among Children, Controls and Control is followed.
                if (valDic.ContainsKey("Children"))
                    children = valDic["Children"];
                else if (valDic.ContainsKey("Controls"))
                    children = valDic["Controls"];
                else if (valDic.ContainsKey("Control"))
                    children = valDic["Control"];
                else
                    continue;

                if (children is Dictionary<string, object>)
                    res.AddRange(FindStatusLists(children as Dictionary<string, object>));
                else if (children is ArrayList)
                {
                    // An array element that is not an object makes this cast throw.
                    foreach (Dictionary<string, object> child in children as ArrayList)
                        res.AddRange(FindStatusLists(child));
                }
            }
            return res;
        }
    }
}
