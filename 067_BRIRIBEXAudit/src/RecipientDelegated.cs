/*
 * Audit record of a delegation: the user it came from and the user it went to.
 */
namespace BRIRIBEX.Audit
{
    public class RecipientDelegated : ICalraLiaEntity
    {
        public Info.User DelegatedFrom { get; set; }
        public Info.User DelegatedTo { get; set; }
    }
}
