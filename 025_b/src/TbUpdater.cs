public class TbUpdater : ODMAManagedArx.IDWGTitleblockUpdater
{
}
