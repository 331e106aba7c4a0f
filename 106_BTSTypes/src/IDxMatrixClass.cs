/*
 * Declares no members; everything comes from IGetClass<DxMatrix>.
 */
namespace BTSTypes
{
    public interface IDxMatrixClass : IGetClass<DxMatrix>
    {
    }
}
