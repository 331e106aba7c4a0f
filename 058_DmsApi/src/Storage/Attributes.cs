/*
 * Gives access by name to one document's attributes within one mapping. Each read and write goes
 * straight to the provider's attribute service using MasterDocument's OdmaId and Mapping, while
 * Update and Refresh act on the whole mapping. MasterDocument has to be set before any member is
 * used.
 */
namespace DmsApi.Storage
{
    /// <summary>
    /// Attributes of a document in one attribute mapping
    /// </summary>
    public class Attributes
    {
        internal DmsDocument MasterDocument { get; set; }

        /// <summary>
        /// Name of the attribute mapping
        /// </summary>
        public string Mapping { get; set; }

        public string this[string name]
        {
            get
            {
                AttributeInfo attr = MasterDocument.DMS.Attributes.Get(MasterDocument.OdmaId, Mapping, new AttributeInfo() { Name = name }, 0, 0);
                // A null result from the provider reads as a null value, so a missing attribute
                // and a null value cannot be told apart.
                return attr == null ? null : attr.Value;
            }
            set
            {
                MasterDocument.DMS.Attributes.Set(MasterDocument.OdmaId, Mapping, new AttributeInfo() { Name = name, Value = value }, true);
            }
        }

        public void Update()
        {
            MasterDocument.DMS.Attributes.Update(MasterDocument.OdmaId, Mapping);
        }

        public void Refresh()
        {
            MasterDocument.DMS.Attributes.Refresh(MasterDocument.OdmaId, Mapping);
        }
    }
}
