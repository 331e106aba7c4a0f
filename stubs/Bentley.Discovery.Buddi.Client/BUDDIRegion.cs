// Stand-in for the maker's discovery client (BUDDI), added by H16: the region type of GetUrl's other form
// (011 casts the region code that its configuration holds). The table is looked up by the code.
namespace Bentley.Discovery.Buddi.Client
{
    public enum Region
    {
    }

    public partial class BUDDIClient
    {
        public string GetUrl(string name, Region region)
        {
            return GetUrl(name, (int)region);
        }
    }
}
