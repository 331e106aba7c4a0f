/*
 * Set of per-user rights flags that can be narrowed by combining it with another set.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class InternalUserPermissions
    {
        public bool IsRightReceiveSubmittal;
        public bool IsRightViewPackage;
        public bool IsRightPublishTransmittal;
        public bool IsAdmin;
        public bool IsRightReviewAnswer;

        /// <summary>
        /// ANDs each flag into other and leaves this instance unchanged, so a right survives only
        /// if both sets grant it.
        /// </summary>
        public void Intersect(ref InternalUserPermissions other)
        {
            other.IsAdmin &= IsAdmin;
            other.IsRightPublishTransmittal &= IsRightPublishTransmittal;
            other.IsRightReceiveSubmittal &= IsRightReceiveSubmittal;
            other.IsRightViewPackage &= IsRightViewPackage;
            other.IsRightReviewAnswer &= IsRightReviewAnswer;
        }
    }
}
