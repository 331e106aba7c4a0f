/*
 * Entity that carries an account URI and a consolidator account URI for an additional reviewer.
 */
namespace BTSTypes
{
    public class AdditionalReviewer : BtsEntity
    {
        public string ConsolidatorAccountUri { get; set; }
        public string AccountUri { get; set; }

        public AdditionalReviewer() : base() { }
    }
    
}
