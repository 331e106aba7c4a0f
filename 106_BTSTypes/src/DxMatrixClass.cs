using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// Typed access to the matrix entity class under the given class name.
    /// </summary>
    public class DxMatrixClass: GetClass<DxMatrix>, IDxMatrixClass
    {
        public DxMatrixClass(Client client, string className)
            : base(client, className)
        {
        }
    }
}
