namespace SyncConfigApp.PSSService {
    using System.Runtime.Serialization;

    // The data contracts of IConfigService that the service reference names and that are not in this fragment.
    // Their members are not known here: each keeps what the service sends in its ExtensionData, so it goes back whole.

    [DataContract(Name = "SyncMapping", Namespace = "http://schemas.datacontract.org/2004/07/PCS.Config")]
    public partial class SyncMapping : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }

    [DataContract(Name = "SyncHistory", Namespace = "http://schemas.datacontract.org/2004/07/PCS.Config")]
    public partial class SyncHistory : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }

    [DataContract(Name = "EndpointFolder", Namespace = "http://schemas.datacontract.org/2004/07/PCS.Config")]
    public partial class EndpointFolder : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }

    [DataContract(Name = "AvailableProject", Namespace = "http://schemas.datacontract.org/2004/07/PCS.Config")]
    public partial class AvailableProject : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }

    [DataContract(Name = "InvalidEndpointFault", Namespace = "http://schemas.datacontract.org/2004/07/PCS.Config")]
    public partial class InvalidEndpointFault : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }

    [DataContract(Name = "InvalidCredential", Namespace = "http://schemas.datacontract.org/2004/07/PCS.Config")]
    public partial class InvalidCredential : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }

    [DataContract(Name = "CredentialFault", Namespace = "http://schemas.datacontract.org/2004/07/PCS.Config")]
    public partial class CredentialFault : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }
}
