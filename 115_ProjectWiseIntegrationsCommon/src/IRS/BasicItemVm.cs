/*
 * Plain holder for an item's name and description.
 */
namespace ProjectWise.Integrations.Common.IRS
{
    public class BasicItemVm
    {
        public string Name { get; set; }
        public string Description { get; set; }
    }
}
