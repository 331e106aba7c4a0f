/*
 * Keeps the datasource passed to its internal constructor in a read-only field.
 */
namespace ProjectWise
{
    public partial class References
    {
        private readonly Datasource ds;

        internal References(Datasource datasource)
        {
            ds = datasource;
        }
    }
} // namespace ProjectWise;
