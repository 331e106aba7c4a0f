using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// Typed access to the matrix row entity class.
    /// </summary>
    public class DxMatrixRowClass: GetClass<DxMatrixRow>, IDxMatrixRowClass
    {
        public DxMatrixRowClass(Client client, string className)
            : base(client, className)
        {
        }
    }
}
