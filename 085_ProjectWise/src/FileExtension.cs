/*
 * Holds only the datasource given to its internal constructor; no other members.
 */
namespace ProjectWise
{
    public class FileExtension
    {
        private readonly Datasource ds;

        internal FileExtension(Datasource datasource)
        {
            ds = datasource;
        }
    }
} // namespace ProjectWise;
