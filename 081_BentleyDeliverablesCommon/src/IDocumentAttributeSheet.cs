/*
 * Declares a data-type enumeration and a contract for filling in, saving and creating document
 * attribute sheets.
 */
namespace Bentley.Deliverables.Common
{
    enum DataType
    {
        Numeric,
        Date,
        Unknown
    }

    interface IDocumentAttributeSheet
    {
        bool SetValue(int columnId, string value, bool isRequired);

        bool SaveExisting();

        int CreateNew( int projectId, int documentId );
    }
}
