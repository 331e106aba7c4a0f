/*---------------------------------------------------------------------------------------+
| Name        : TransmittalLibrary.cs
| Description : class for browsing or searching projects and folders.
+---------------------------------------------------------------------------------------*/
#region using
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Objects;
using BTSTypes.Operation.GetOutgoingPackage;
using ProjectWise.Deliverables.Management.Client.Managed.Connection;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using System;
using System.Collections.Generic;
using System.Linq;
using WSGSharp;
#endregion


namespace ProjectWise.Deliverables.Management.Client.Managed
    {
    public partial class TransmittalLibrary
        {
        #region Public Methods
        /// <summary>
        /// Gets transmittal by package uri.
        /// </summary>
        /// <param name="projectId">project id.</param>
        /// <param name="transmittalUri">transmittal uri(active transmittals).</param>
        /// <param name="projectInfo">project information.</param>
        /// <param name="isNewVersion">if the transmiottal is created only for a new version</param>
        /// <param name="isTemplate">if the transmittal represents a template (without actual content)</param>
        /// <returns>
        /// transmittal.
        /// </returns>
        public PWTransmittal GetProjectAndTransmittalInfoByUri(ILogContext logScope, int projectId, PackageId transmittalUri, out PWProjectInfo projectInfo, out Guid projectGuid, out TransmittalTypes.ValidationParameter[] validationParameters, bool isIssuedPackage, bool isNewVersion, bool isTemplate)
            {
            validationParameters = ProjectInfoTranslator.GetValidationParameters();

            string bentleyConnectKey = GetExistingBcProjectId(projectId, out projectGuid);

            return GetProjectAndTransmittalInfoByUri(logScope.CreatePWProjectScope("GetProjectAndTransmittalInfoByUri", projectId), bentleyConnectKey, transmittalUri, out projectInfo, projectGuid, isIssuedPackage, isNewVersion, isTemplate);
            }


        public PWTransmittal GetProjectAndTransmittalInfoByUri(ILogContext logScope, string bentleyConnectKey, PackageId transmittalUri, out PWProjectInfo projectInfo, Guid projectGuid, bool isIssuedPackage, bool isNewVersion, bool isTemplate)
            {
            projectInfo = null;


            PWOutgoingTransmittal transmittal;

            Guid dxmRowId = Guid.Empty;
            IssueStatus issueStatus;              
            string purposeName;
            Guid transmittalPackageId;
            Project projectWiseTransmittalProject;

            DateTime? transmittalIssuedDate;

            Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> oldFoldersAndFiles = null;

            TransmittalPWAttribute[] templateAttributes = null;

            if (!isIssuedPackage && !isNewVersion)
                {
                logScope.Log("GetProjectAndTransmittalInfoByUri. Fetching draft transmittal package: ({0})", transmittalUri);

                //We are dealing with new or editable transmittals.
                IGetAllRequestMessage<Project> getTransmittalProjectForDraftsRequest = GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey);
                this.m_wsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] { getTransmittalProjectForDraftsRequest });

                OutgoingPackage transmittalPackage = PackageData.DraftTransmittal.GetDraftPackage(logScope, this.m_wsgClientMinimalTree, transmittalUri);

                if (transmittalPackage == null)
                    throw new Exception(Properties.Resources.ErrorPackageNotFound);

                transmittal = new PWOutgoingTransmittal(bentleyConnectKey, transmittalPackage, CurrentUser);
                //if draftRow Id is set, we cannot add any more finalized Row Id in later process
                if (transmittalPackage.DxMatrixRow != null)
                    dxmRowId = transmittalPackage.DxMatrixRow.Id;

                //save the outgoing transmittal information for future comparison with the new package
                issueStatus = transmittalPackage.IssueStatus;
                purposeName = transmittalPackage.PurposeName;
                transmittalPackageId = transmittalPackage.Id;
                transmittalIssuedDate = transmittalPackage.IssuedDate;

                projectWiseTransmittalProject = getTransmittalProjectForDraftsRequest.Response.SingleOrDefault();

                // If the transmittal is a template, return all the attributes
                if (isTemplate && transmittalPackage.PackageItemAttributeTemplates != null)
                    templateAttributes = transmittalPackage.PackageItemAttributeTemplates.OrderBy(x => x.SequenceNumber).Select(TransmittalPWAttribute.CreateAttribute).ToArray();
                }
            else
                {
                BTSTypes.Operations.GetOutgoingPackageResponse opResponse = GetOutgoingPackage(logScope, transmittalUri);

                OutgoingPackageInfo opInfo = opResponse.Package;
                if (opInfo == null)
                    throw new Exception(Properties.Resources.ErrorPackageNotFound);


                projectWiseTransmittalProject = !isIssuedPackage || isTemplate || isNewVersion ? GetTransmittalProjectForDrafts(logScope, bentleyConnectKey) : GetMinimalTransmittalProject(logScope, bentleyConnectKey);
                transmittal = new PWOutgoingTransmittalFromInfo(bentleyConnectKey, opInfo, CurrentUser, isNewVersion);
                //if draftRow Id is set, we cannot add any more finalized Row Id in later process
                if (opInfo.DxMatrixRow != null)
                    dxmRowId = opInfo.DxMatrixRow.Id;

                //save the outgoing transmittal information for future comparison with the new package
                issueStatus = opInfo.IssueStatus;
                purposeName = opInfo.PurposeName;
                transmittalPackageId = opInfo.Id;
                if (isNewVersion)
                    {
                    DateTime transmittalLatestDate;
                    oldFoldersAndFiles = HarvestDocumentsFromRelatedVersions(logScope, bentleyConnectKey, opInfo, out transmittalLatestDate);
                    transmittalIssuedDate = transmittalLatestDate;
                    }
                else
                    transmittalIssuedDate = opInfo.IssuedDate;

                // If the transmittal is a template, return all the attributes
                if (isTemplate && opInfo.PackageItemAttributeTemplates != null)
                    templateAttributes = opInfo.PackageItemAttributeTemplates.OrderBy(x => x.SequenceNumber).Select(TransmittalPWAttribute.CreateAttribute).ToArray();
                }


            if (projectWiseTransmittalProject == null)
                throw new Exception(Properties.Resources.ErrorProjectNotFound);



            projectInfo = ReadProjectInfo(logScope, projectWiseTransmittalProject, CurrentUser, projectGuid, validationParameters: null);


            // Set template attributes if found
            if (isTemplate && templateAttributes != null)
                {
                projectInfo.AttributeSet = templateAttributes;

                // Mark the transmittal as a template
                transmittal.MarkAsTemplate(transmittalPackageId);
                }

            AddMissingAttributes(logScope, bentleyConnectKey, projectInfo.ProjectWiseUri, projectWiseTransmittalProject.Id, projectInfo.LinkedProjectID, projectGuid);

            //Compare the row id in the new dx matrix, if rowId changed, then process the rows with the another id.
            if (projectWiseTransmittalProject.CurrentDxMatrix != null && dxmRowId != Guid.Empty)
                {
                Guid rowId = dxmRowId;
                if(rowId != Guid.Empty && 
                   projectWiseTransmittalProject.CurrentDxMatrix.Rows.All(x => x.Id != rowId))
                    {
                    //if the row id is changed, if the transmittal is finalized or published, we can only store new row Id.
                    transmittal.ClearDxmRow();

                     logScope.Log("Client.DxMatrixRows.Get ({0}, {1})", bentleyConnectKey, rowId);    
                     
                     DxMatrixRow oldRow = m_wsgClient.DxMatrixRows.Get(bentleyConnectKey, rowId);
                     if (oldRow != null)
                         {
                         if (issueStatus == IssueStatus.TRANSMITTED || issueStatus == IssueStatus.PUBLISHED || isTemplate)
                             {
                             DxMatrixRow newRow = projectWiseTransmittalProject.CurrentDxMatrix.Rows.FirstOrDefault(x => x.PurposeName == oldRow.PurposeName && x.RowName == oldRow.RowName);
                             //if the new dxm row matches,save the new id in the transmittal.
                             if (newRow != null && newRow.PurposeName == purposeName)
                                 {
                                 DxMRowData newData = newRow.GetParsedData();
                                 DxMRowData oldData = oldRow.GetParsedData();

                                 bool matchAttributes = newData.MaxRespPeriod == oldData.MaxRespPeriod &&
                                     newData.Attributes.Count == oldData.Attributes.Count &&
                                     newData.Recipients.Count == oldData.Recipients.Count &&
                                     newData.Attributes.All(x => oldData.Attributes.Any(y => y.Name.Equals(x.Name, StringComparison.InvariantCultureIgnoreCase)
                                                                                            && y.Value.Equals(x.Value, StringComparison.InvariantCultureIgnoreCase))) &&
                                     newData.Recipients.All(x => oldData.Recipients.Any(y => y.Email.Equals(x.Email, StringComparison.InvariantCultureIgnoreCase)
                                                                                              && y.Comment.Equals(x.Comment, StringComparison.InvariantCultureIgnoreCase)
                                                                                              && y.ResponseType == x.ResponseType));
                                 transmittal.SetDxmRowId(newRow.Id, matchAttributes);
                                 }
                             }
                         else
                             {
                             //create a fake row with old row name, so that we can add the old data into notes.
                             transmittal.SetDxmRowId(rowId, false, oldRow.RowName);
                             }
                         }
                    }

                }


            //if project Info does not contain the purpose, use the first purpose in the X2 matrix.
            if (Guid.Empty == transmittal.Purpose.Id)
                {
                //this function finds the purpose by using the name from the package.
                //If transmittal does not have them, it will use the first one.
                //Revit will always return empty purpose id.
                //InDesign's purpose name would not maintach a name from the package, so it will use the first one. 
                transmittal.Purpose.Id = LoadOutgoingTransmittalPurposeId(projectWiseTransmittalProject.Purposes, transmittal.Purpose);    
                }

            //when a new version is being created, the attributes must be set from scratch. Mark it as
            //template.
            if(isNewVersion)
                transmittal.MarkAsTemplate(transmittalPackageId);

            MergeDraftWithProjectWise(transmittal, isNewVersion, oldFoldersAndFiles, transmittalIssuedDate);



            return transmittal;
            }

        protected virtual Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>> HarvestDocumentsFromRelatedVersions(ILogContext logScope, string bentleyConnectKey, OutgoingPackageInfo package, out DateTime lastIssuedDate)
            {
            //harvested documents by the past count
            RelatedVersionedPackageInfo[] relatedVersionedPackages = package.RelatedVersionedPackages.Where(r => !r.IsSuperseded).ToArray();

            List<Guid> relatedPackages = relatedVersionedPackages.Select(r => r.Id).ToList();
            Guid currentPackageId = package.Id;

            lastIssuedDate = package.IssuedDate;

            //it shouldn't be empty, but just in case...
            if (!relatedPackages.Any())
                return new Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>>(new PWTrFolder[0], new PWTrDocument[0]);

            //Get the date of the last issued related version
            var lastOutgoingPackage = relatedVersionedPackages.Where(v => v.IssuedDate.HasValue).OrderBy(v => v.IssuedDate).LastOrDefault();
            if(lastOutgoingPackage != null)
                {
                if(lastOutgoingPackage.IssuedDate > lastIssuedDate)
                    lastIssuedDate = lastOutgoingPackage.IssuedDate.Value;
                }

            logScope.Log("Client.OutgoingPackages.GetAllRequest * {0}", relatedPackages.Count);
            
            IGetAllRequestMessage<OutgoingPackage>[] projectPackageCommands = relatedPackages.Select(id => 
                m_wsgClient.OutgoingPackages.GetAllRequestBuilder()
                .ByTransmittalId(id)
                .SelectDeepInfo()
                .Build()).ToArray();

            logScope.Log("Client.ExecuteMultipartRequest ({0})", bentleyConnectKey);

            m_wsgClient.ExecuteMultipartRequest(projectPackageCommands);

            OutgoingPackage[] outgoingPackages = projectPackageCommands.Where(r => r.Response != null).Select(r => r.Response.First()).ToArray();

            OutgoingPackageFolder[] allFolders = outgoingPackages.SelectMany(p => p.Folders).Where(f => null != f.ParentFolder).ToArray();

            int nextFolderId = unchecked(Int32.MaxValue - allFolders.Length - 1);
            //create a map between Guids and integers as the underlying management library works with integers for folder ids
            Dictionary<Tuple<Guid, Guid>, int> folderIdMap = allFolders.ToDictionary(f => new Tuple<Guid, Guid>(f.Package.Id, f.Id), f => --nextFolderId);

            //create a reverse id mapping function
            Func<Guid, Guid, int> getFolderIdFn = (packageId, folderId) =>
                {
                Tuple<Guid, Guid> key = new Tuple<Guid, Guid>(packageId, folderId);
                return folderIdMap.ContainsKey(key) ? folderIdMap[key] : 0;
                };

            Func<OutgoingPackageItem, PWTrDocument> toTrDoc = d => new PWTrDocument(logScope, d, relatedPackages.Union(new Guid[] { currentPackageId }), getFolderIdFn);

            IEnumerable<OutgoingPackageItem> allDocuments = outgoingPackages.SelectMany(p => p.Items).Where(d => d.Type != PackageItemType.REFERENCE
                                                                                                    && Guid.Empty != PWHelper.GetPWDocId(d.ExternalId));


            IEnumerable<PWTrFolder> allFolderInfo = allFolders
                .Select(f => new PWTrFolder(logScope, f, relatedPackages.Union(new Guid[] { currentPackageId }), getFolderIdFn));

            return new Tuple<IEnumerable<PWTrFolder>, IEnumerable<PWTrDocument>>(allFolderInfo, allDocuments.Select(toTrDoc));
            }

        protected virtual BTSTypes.Operations.GetOutgoingPackageResponse GetOutgoingPackage(ILogContext logScope, PackageId transmittalUri)
            {
            
            logScope.Log("Client.Operations.GetOutgoingPackage ({0})", transmittalUri);

            return m_wsgClient.Operations.GetOutgoingPackage(transmittalUri.BentleyConnectKey, transmittalUri.Id);
            }
        
        protected virtual BTSTypes.Operations.GetIncomingPackageResponse GetIncomingPackage(ILogContext logScope, PackageId transmittalUri)
            {
            logScope.Log("Client.Operations.GetIncomingPackage ({0})", transmittalUri);

            return m_wsgClient.Operations.GetIncomingPackage(transmittalUri.BentleyConnectKey, transmittalUri.Id);
            }

        public PWTransmittal GetProjectAndSubmittalInfoByUri(ILogContext logScope, int projectId, PackageId transmittalUri, out PWProjectInfo projectInfo, out Guid projectGuid, out TransmittalTypes.ValidationParameter[] validationParameters, bool isTemplate)
            {
            validationParameters = ProjectInfoTranslator.GetValidationParameters();

            string bentleyConnectKey = GetExistingBcProjectId(projectId, out projectGuid);

            return GetProjectAndSubmittalInfoByUri(logScope.CreatePWProjectScope("GetProjectAndSubmittalInfoByUri", projectId), bentleyConnectKey, transmittalUri, out projectInfo, projectGuid, isTemplate);
            }


        public PWTransmittal GetProjectAndSubmittalInfoByUri(ILogContext logScope, string bentleyConnectKey, PackageId transmittalUri, out PWProjectInfo projectInfo, Guid projectGuid, bool isTemplate)
            {
            projectInfo = null;
             
            BTSTypes.Operations.GetIncomingPackageResponse opResponse = GetIncomingPackage(logScope, transmittalUri);

            BTSTypes.Operation.GetIncomingPackage.IncomingPackageInfo opInfo = opResponse.Package;
            if (opInfo == null)
                throw new Exception(Properties.Resources.ErrorPackageNotFound);

            //Update the internal IncomingTransmittal properties
            PWIncomingTransmittal transmittal = new PWIncomingTransmittal(bentleyConnectKey, opInfo, CurrentUser);

            BTSTypes.Operation.GetIncomingPackage.IncomingProjectInfo opProjectInfo = opResponse.Project;
            if (opProjectInfo == null)
                throw new Exception(Properties.Resources.ErrorProjectNotFound);


            Project projectWiseTransmittalProject = isTemplate ? GetTransmittalProjectForDrafts(logScope, bentleyConnectKey) : GetMinimalTransmittalProject(logScope, bentleyConnectKey);

            if (projectWiseTransmittalProject == null)
                throw new Exception(Properties.Resources.ErrorProjectNotFound);

            projectInfo = ReadProjectInfo(logScope,  projectWiseTransmittalProject, CurrentUser, projectGuid, validationParameters: null);

            AddMissingAttributes(logScope, bentleyConnectKey, projectInfo.ProjectWiseUri, opProjectInfo.Id, projectInfo.LinkedProjectID, projectGuid);

            if (isTemplate)
                transmittal.MarkAsTemplate(projectInfo.AvailableClassifications, ref projectInfo.AttributeSet);

            MergeDraftWithProjectWise(transmittal, false, null, null);

            return transmittal;
            }

        /// <summary>
        /// Get specified RFI
        /// </summary>
        /// <param name="isSubmittal"></param>
        /// <param name="projectId">Specified project</param>
        /// <param name="isForDraft"></param>
        /// <param name="rfiUri">Specified RFI</param>
        /// <param name="projectInfo"></param>
        /// <param name="projectGuid"></param>
        /// <param name="validationParameters"></param>
        /// <returns></returns>
        public PWRFI GetProjectAndRFIInfoByUri(ILogContext logScope, bool isSubmittal, int projectId, bool isForDraft, PackageId rfiUri, out PWProjectInfo projectInfo, out Guid projectGuid, out TransmittalTypes.ValidationParameter[] validationParameters)
            {
            validationParameters = ProjectInfoTranslator.GetValidationParameters();
            string bentleyConnectKey = GetExistingBcProjectId(projectId, out projectGuid);

            if (isSubmittal)
                return GetProjectAndSubmittalRFIInfoByUri(logScope.CreatePWProjectScope("GetProjectAndSubmittalRFIInfoByUri", projectId), bentleyConnectKey, rfiUri, isForDraft, out projectInfo, projectGuid);

            return GetProjectAndRFIInfoByUri(logScope.CreatePWProjectScope("GetProjectAndRFIInfoByUri", projectId), bentleyConnectKey, isForDraft, rfiUri, out projectInfo, projectGuid);
            }
        #endregion
        }
    }
