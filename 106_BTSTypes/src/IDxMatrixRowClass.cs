/*
 * Adds nothing of its own beyond IGetClass bound to DxMatrixRow.
 */
namespace BTSTypes
{
    public interface IDxMatrixRowClass : IGetClass<DxMatrixRow>
    {
    }
}
