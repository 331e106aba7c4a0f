/*
 * Upgrade progress states, from None (0) through Acting and Done to Failed (3).
 */
namespace BRIRIBEX.Model.Enum
{
    public enum UpgradeStatus : int
    {
        None = 0,
        Acting = 1,
        Done = 2,
        Failed = 3
    }
}
