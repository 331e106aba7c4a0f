namespace SyncConfigApp.PSSService {
    using System.Runtime.Serialization;
    using System;
    using System.ServiceModel;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name="CurrentStatus", Namespace="http://schemas.datacontract.org/2004/07/PCS.Config")]
    public enum CurrentStatus : int {
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        Idle = 0,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        Queued = 1,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        CheckingForChanges = 2,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        Synchronizing = 3,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        UploadingFiles = 4,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        DownloadingFiles = 5,
    }
    
    [System.Runtime.Serialization.DataContractAttribute(Name="SyncStatus", Namespace="http://schemas.datacontract.org/2004/07/PCS.Config")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")]
    public enum SyncStatus : int {
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        Success = 0,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        Warning = 1,
        
        [System.Runtime.Serialization.EnumMemberAttribute()]
        Failure = 2,
    }
    
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="PSSService.IConfigService")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public interface IConfigService {
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/GetAvailableAdapters", ReplyAction="http://tempuri.org/IConfigService/GetAvailableAdaptersResponse")]
        string[] GetAvailableAdapters();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/IsValidMappingPath", ReplyAction="http://tempuri.org/IConfigService/IsValidMappingPathResponse")]
        bool IsValidMappingPath(string adapterType, string path);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/SetSpaceCredentials", ReplyAction="http://tempuri.org/IConfigService/SetSpaceCredentialsResponse")]
        void SetSpaceCredentials(SyncConfigApp.PSSService.BentleyConnectCredential cred);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/CreateProject", ReplyAction="http://tempuri.org/IConfigService/CreateProjectResponse")]
        System.Guid CreateProject(string name);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/GetAdapterCredentials", ReplyAction="http://tempuri.org/IConfigService/GetAdapterCredentialsResponse")]
        SyncConfigApp.PSSService.AdapterCredential[] GetAdapterCredentials();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/AddAdapterCredential", ReplyAction="http://tempuri.org/IConfigService/AddAdapterCredentialResponse")]
        void AddAdapterCredential(SyncConfigApp.PSSService.AdapterCredential credential);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/DeleteAdapterCredential", ReplyAction="http://tempuri.org/IConfigService/DeleteAdapterCredentialResponse")]
        void DeleteAdapterCredential(SyncConfigApp.PSSService.AdapterCredential credential);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/IsAdmin", ReplyAction="http://tempuri.org/IConfigService/IsAdminResponse")]
        bool IsAdmin();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/SetAdminStatus", ReplyAction="http://tempuri.org/IConfigService/SetAdminStatusResponse")]
        void SetAdminStatus(string username, bool isAdmin);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/GetAdminStatus", ReplyAction="http://tempuri.org/IConfigService/GetAdminStatusResponse")]
        SyncConfigApp.PSSService.BentleyConnectCredential[] GetAdminStatus();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/GetSyncHistory", ReplyAction="http://tempuri.org/IConfigService/GetSyncHistoryResponse")]
        SyncConfigApp.PSSService.SyncHistory[] GetSyncHistory(System.Guid mappingId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/SetHistoryCount", ReplyAction="http://tempuri.org/IConfigService/SetHistoryCountResponse")]
        void SetHistoryCount(int count);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/GetHistoryCount", ReplyAction="http://tempuri.org/IConfigService/GetHistoryCountResponse")]
        int GetHistoryCount();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/AddSyncMapping", ReplyAction="http://tempuri.org/IConfigService/AddSyncMappingResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(SyncConfigApp.PSSService.InvalidEndpointFault), Action="http://tempuri.org/IConfigService/AddSyncMappingInvalidEndpointFaultFault", Name="InvalidEndpointFault", Namespace="http://schemas.datacontract.org/2004/07/PCS.Config")]
        [System.ServiceModel.FaultContractAttribute(typeof(SyncConfigApp.PSSService.InvalidCredential), Action="http://tempuri.org/IConfigService/AddSyncMappingInvalidCredentialFault", Name="InvalidCredential", Namespace="http://schemas.datacontract.org/2004/07/PCS.Config")]
        SyncConfigApp.PSSService.SyncMapping AddSyncMapping(string adapterType, string root, System.Guid project, int folderId, string[] excluded);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/AddSyncMappingByScope", ReplyAction="http://tempuri.org/IConfigService/AddSyncMappingByScopeResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(SyncConfigApp.PSSService.InvalidEndpointFault), Action="http://tempuri.org/IConfigService/AddSyncMappingByScopeInvalidEndpointFaultFault", Name="InvalidEndpointFault", Namespace="http://schemas.datacontract.org/2004/07/PCS.Config")]
        [System.ServiceModel.FaultContractAttribute(typeof(SyncConfigApp.PSSService.InvalidCredential), Action="http://tempuri.org/IConfigService/AddSyncMappingByScopeInvalidCredentialFault", Name="InvalidCredential", Namespace="http://schemas.datacontract.org/2004/07/PCS.Config")]
        SyncConfigApp.PSSService.SyncMapping AddSyncMappingByScope(string adapterType, string root, int scopeId, int folderId, string[] excluded);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/GetMappingList", ReplyAction="http://tempuri.org/IConfigService/GetMappingListResponse")]
        SyncConfigApp.PSSService.SyncMapping[] GetMappingList();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/DeleteSyncMapping", ReplyAction="http://tempuri.org/IConfigService/DeleteSyncMappingResponse")]
        void DeleteSyncMapping(System.Guid mappingId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/EnumerateFolders", ReplyAction="http://tempuri.org/IConfigService/EnumerateFoldersResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(SyncConfigApp.PSSService.CredentialFault), Action="http://tempuri.org/IConfigService/EnumerateFoldersCredentialFaultFault", Name="CredentialFault", Namespace="http://schemas.datacontract.org/2004/07/PCS.Config")]
        SyncConfigApp.PSSService.EndpointFolder[] EnumerateFolders(string type, string path);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/RequestSync", ReplyAction="http://tempuri.org/IConfigService/RequestSyncResponse")]
        void RequestSync(System.Guid mappingId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/EnableSync", ReplyAction="http://tempuri.org/IConfigService/EnableSyncResponse")]
        void EnableSync(System.Guid mappingId, bool isEnabled);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/GetPendingCleanups", ReplyAction="http://tempuri.org/IConfigService/GetPendingCleanupsResponse")]
        System.Guid[] GetPendingCleanups();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IConfigService/EnumerateProjects", ReplyAction="http://tempuri.org/IConfigService/EnumerateProjectsResponse")]
        SyncConfigApp.PSSService.AvailableProject[] EnumerateProjects();
    }
}
