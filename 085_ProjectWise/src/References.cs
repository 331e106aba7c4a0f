namespace ProjectWise
{
    public class References
    {
        private readonly Datasource ds;

        internal References(Datasource datasource)
        {
            ds = datasource;
        }
    }
} // namespace ProjectWise;
