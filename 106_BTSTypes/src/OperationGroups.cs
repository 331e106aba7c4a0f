namespace BTSTypes
{
    /// <summary>
    /// The draft package operations of <see cref="IOperations"/>.
    /// </summary>
    public interface IDraftPackageOperations
    {
    }

    /// <summary>
    /// The correspondence question operations of <see cref="IOperations"/>.
    /// </summary>
    public interface ICorrespondenceQuestionOperations
    {
    }

    /// <summary>
    /// The project dashboard operations of <see cref="IOperations"/>.
    /// </summary>
    public interface IProjectDashboardOperations
    {
    }

    /// <summary>
    /// A repository whose client can build minimal object trees (only the related instances' ids unless asked for more).
    /// </summary>
    public interface IRepositoryMinimalTree
    {
    }
}
