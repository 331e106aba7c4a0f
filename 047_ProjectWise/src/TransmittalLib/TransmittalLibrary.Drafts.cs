/*
 * Creates, saves, deletes, issues, archives and exports transmittal packages and RFIs through
 * WsgClient. Most methods turn the local integer project id into a ProjectId from the active
 * ProjectWise datasource, look up the linked project guid with GetExistingBCProjectId, and pass it
 * to an RFIUpdater, a PackageUpdater or a WsgClient.Operations call. Transmittal drafts that come
 * back from create or update go through MergeDraftWithProjectWise before they are returned. Export
 * takes two steps: ExportPackages starts file generation and returns a process id, and
 * CheckFileGenerationStatus then checks that id for the finished file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BTSTypes;
using WSGSharp;
using ProjectWise;
using TransmittalLib.Helpers;
using TransmittalTypes;
using BRIRIBEX.Model.Enum;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        #region RFI Draft Methods
        /// <summary>
        /// The second argument to Create is the Id of the single WsgClient project whose
        /// BentleyConnectKey equals the looked-up guid. Single throws if no project matches or if
        /// several do.
        /// </summary>
        public PWRFI AddRFIDraft(int projectId, PWRFI pwRFI)
        {
            ProjectWise.Datasource ds = ProjectWise.Datasource.CreateFromActive();
            ProjectId pwProjectId = ds.Projects.MakeFromLocalId(projectId);

            string bcProjectGuid = GetExistingBCProjectId(ds, pwProjectId);

            RFIUpdater updater = new RFIUpdater(WsgClient);
            return updater.Create(bcProjectGuid,
                                    WsgClient.Projects.GetAll(bcProjectGuid, x => x.Id, x => x.BentleyConnectKey == GetExistingBCProjectId(ds, pwProjectId)).Single().Id,
                                    pwRFI,
                                    CurrentUser);
        }
        /// <summary>
        /// Hands the previous and the edited RFI to RFIUpdater.Update together with the current
        /// user. Unlike the add path, no project Id is looked up through WsgClient.Projects here.
        /// </summary>
        public PWRFI SaveRFIDraft(int projectId, PWRFI oldRFI, PWRFI newRFI)
        {
            ProjectWise.Datasource ds = ProjectWise.Datasource.CreateFromActive();
            ProjectWise.ProjectId pwProjectId = ds.Projects.MakeFromLocalId(projectId);

            string bcProjectGuid = GetExistingBCProjectId(ds, pwProjectId);

            RFIUpdater updater = new RFIUpdater(WsgClient);

            return updater.Update(bcProjectGuid, oldRFI, newRFI, CurrentUser);
        }
        #endregion
        #region Transmittal Draft Methods
        public PWTransmittal AddTransmittalDraft(int projectId, PWTransmittal pwTransmittal)
        {
            ProjectWise.Datasource ds = ProjectWise.Datasource.CreateFromActive();
            ProjectWise.ProjectId pwProjectId = ds.Projects.MakeFromLocalId(projectId);

            string bcProjectGuid = GetExistingBCProjectId(ds, pwProjectId);

            PackageUpdater updater = new PackageUpdater(WsgClient);
            // The project Id is resolved with the same Single lookup as in AddRFIDraft, so it
            // throws in the same cases.
            var newPackage = updater.Create(bcProjectGuid, 
                                     WsgClient.Projects.GetAll(bcProjectGuid, x => x.Id, x => x.BentleyConnectKey == GetExistingBCProjectId(ds, pwProjectId)).Single().Id,
                                     pwTransmittal,
                                     CurrentUser);

            // The datasource from the first line is reused, so the merge runs against the same
            // active ProjectWise connection.
            MergeDraftWithProjectWise(ds, newPackage);

            return newPackage;
        }
        public PWTransmittal SaveTransmittalDraft(int projectId, PWTransmittal oldTr, PWTransmittal newTr)
        {
            ProjectWise.Datasource ds = ProjectWise.Datasource.CreateFromActive();
            ProjectWise.ProjectId pwProjectId = ds.Projects.MakeFromLocalId(projectId);

            string bcProjectGuid = GetExistingBCProjectId(ds, pwProjectId);
            
            PackageUpdater updater = new PackageUpdater(WsgClient);
            var updatedPackage = updater.Update(bcProjectGuid,
                                     WsgClient.Projects.GetAll(bcProjectGuid, x => x.Id, x => x.BentleyConnectKey == GetExistingBCProjectId(ds, pwProjectId)).Single().Id,
                                     oldTr, newTr,
                                     CurrentUser);

            MergeDraftWithProjectWise(ds, updatedPackage);

            return updatedPackage;
        }
        /// <summary>
        /// Each URI string must parse as a Guid. A bad one makes the Guid constructor throw while
        /// the request list is being built, before any request is sent. If both arrays are empty,
        /// an empty request list is executed.
        /// </summary>
        public void DeleteTransmittalDraft(string repositoryId, string[] transmittalUris, string[] rfiUris)
        {
            // The Cast types the list as ICrudRequestMessage, so the RFI delete requests can be
            // added to the same list. All the deletes then go out in one multipart call.
            var deleteRequests = transmittalUris.Select(uri => WsgClient.OutgoingPackages.DeleteRequest(repositoryId, new Guid(uri))).Cast<ICrudRequestMessage>().ToList();
            deleteRequests.AddRange(rfiUris.Select(uri => WsgClient.OutgoingRFIs.DeleteRequest(repositoryId, new Guid(uri))));
            WsgClient.ExecuteMultipartRequest(deleteRequests);
        }
        #endregion
        #region Issuing Transmittals
        public void IssueTransmittal(PackageId transmittalUri)
        {
            // Only starts the issue operation on the server. This method gives back no result or
            // status.
            WsgClient.Operations.BeginIssue(transmittalUri.BentleyConnectKey, transmittalUri.Id);
        }
        /// <summary>
        /// Sends a Confirm response for the given task with a fixed true flag. notifyIssuer is
        /// passed through and defaults to true.
        /// </summary>
        public void ConfirmTask(PackageId transmittalUri, Guid taskId, bool notifyIssuer = true)
        {
            WsgClient.Operations.RespondIssueTask(transmittalUri.BentleyConnectKey, transmittalUri.Id,
                                                    BRIRIBEX.Model.Enum.IssueTaskType.Confirm, taskId, true, notifyIssuer);
        }
        #endregion
        #region Archiving / Exporting
        public void Archive(string repositoryId, IEnumerable<Guid> incomingPackageIds, IEnumerable<Guid> outgoingPackageIds, bool unArchive)
        {
            // The same call archives or, when unArchive is true, restores the listed incoming and
            // outgoing packages.
            WsgClient.Operations.Archive(repositoryId, incomingPackageIds, outgoingPackageIds, unArchive);
        }
        public Guid ExportPackages(IEnumerable<Guid> incomingPackages, IEnumerable<Guid> outgoingPackages,
                                            string incomingPackagesFilter, string outgoingPackagesFilter, 
                                            int projectId)
        {
            ProjectWise.Datasource ds = ProjectWise.Datasource.CreateFromActive();
            ProjectWise.ProjectId pwProjectId = ds.Projects.MakeFromLocalId(projectId);
            string bcProjectGuid = GetExistingBCProjectId(ds, pwProjectId);

            // The ProjectWise PersistentId and the linked project guid are both sent along with
            // the package ids and filters. The returned Guid is the process id that
            // CheckFileGenerationStatus expects.
            return WsgClient.Operations.GeneratePackagesInfoXlsStart(incomingPackages, outgoingPackages, incomingPackagesFilter, outgoingPackagesFilter, 
                                                                    pwProjectId.PersistentId, bcProjectGuid);
        }
        public bool CheckFileGenerationStatus(Guid processId, out string fileUrl, out string fileName)
        {
           // The bool result comes straight from GeneratePackagesInfoXlsEnd. fileUrl and fileName
           // are filled by that same call.
           return WsgClient.Operations.GeneratePackagesInfoXlsEnd(processId, out fileUrl, out fileName);
        }
        #endregion
    }
}
