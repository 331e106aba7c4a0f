namespace ODMAManagedArx
{
    public class ManagedServices
    {
        /// <summary>
        /// Sets or gets reference to command handler provider
        /// </summary>
        public static ICommandHandlerProvider CommandHandlerProvider
        { get; set; }
    }
}
