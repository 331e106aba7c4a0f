using System;
using System.Runtime.Serialization;

using Bentley.ECSystem;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Operations;

namespace Bentley.ECOM.ProjectWiseProvider.Spatial
{    
    [Serializable]
	public class SpatialLocation : ICloneable
	{
        public Guid srsGuid;
        public Guid geometryGuid;
        public Int32 locationSource;
        public Byte[] WKB;

		public Object Clone()
		{
			SpatialLocation spatialLocation = new SpatialLocation(); 
			spatialLocation.srsGuid = this.srsGuid;
			spatialLocation.geometryGuid = this.geometryGuid;
			spatialLocation.locationSource = this.locationSource;
			spatialLocation.WKB = (Byte[])this.WKB.Clone();
			return spatialLocation;
		}
	}

	public class SpatialLocationAccessor : Bentley.Collections.NamedValueAccessor<SpatialLocation, SpatialLocation>
	{
		public SpatialLocationAccessor() : base()
		{
		}
	}


    [DataContractAttribute]
    public class RetrieveSpatialLocation : ECOperation
    {
        [DataMemberAttribute]
        public Guid srsGuid;
    }
}
