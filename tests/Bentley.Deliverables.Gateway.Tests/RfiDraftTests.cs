/*
 * Checks that an RFI draft which arrives from the service with no recipient list still converts
 * into a draft. The result has a null main recipient and an empty CC list, not a null one.
 */
using System.Linq;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Tests;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    [Collection("deliverables services")]
    public class RfiDraftTests
    {
        [Fact]
        public void AnRFIDraftSavedBeforeItsRecipientsAreChosenReadsWithNone()
        {
            // the service sends a draft without recipients without its recipient list
            var draft = new BTSTypes.OutgoingRFI { Name = "Pump sizes", Questions = new BTSTypes.OutgoingRFIQuestion[0] };

            // PWRFI.From gets a draft whose recipient fields were never set, so the conversion has
            // to cope with them being absent.
            var rfi = PWRFI.From(DeliverablesServices.ProjectKey, new LogScope("tests").Start("rfi"), draft, "ann@example.test", null, null, false);

            Assert.Equal(RFIStatuses.Draft, rfi.RFIStatus);
            Assert.Null(rfi.MainRecipient);
            Assert.Empty(rfi.CCRecipients);
        }
    }
}
