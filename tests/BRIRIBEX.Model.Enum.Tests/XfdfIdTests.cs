/*
 * Checks that Xfdf container and item identifiers keep their kind and Guid through ToString and
 * parsing. It also checks that parsing refuses text of another kind, with a single dash, or with
 * an empty Guid, and that constructing a container of kind Transmittal throws.
 */
using System;
using BRIRIBEX.Model.Enum;
using Xunit;

namespace BRIRIBEX.Model.Enum.Tests
{
    public class XfdfIdTests
    {
        [Fact]
        public void MarkupIdsRoundTripThroughText()
        {
            var id = Guid.NewGuid();
            var container = XfdfContainer.Parse(new XfdfContainer(XfdfContainerType.PackagesList, id).ToString());
            Assert.Equal(XfdfContainerType.PackagesList, container.ContainerType);
            Assert.Equal(id, container.ContainerId);

            Assert.True(XfdfItem.TryParse(new XfdfItem(XfdfItemType.Common, id).ToString(), out var item));
            Assert.Equal(XfdfItemType.Common, item.ItemType);
            Assert.Equal(id, item.ItemId);
        }

        [Fact]
        public void IdsOfOtherKindsOrFormsAreRefused()
        {
            var id = Guid.NewGuid();
            // Each refused string is built by hand from the numeric kind, a separator and a Guid,
            // so each case fails on its kind, its Guid value or its separator rather than on
            // unreadable text.
            Assert.False(XfdfItem.TryParse((int)XfdfItemType.IncomingPackageItem + "--" + id, out _));
            Assert.False(XfdfItem.TryParse((int)XfdfItemType.Common + "--" + Guid.Empty, out _));
            Assert.False(XfdfContainer.TryParse((int)XfdfContainerType.PackagesList + "-" + id, out _));
            Assert.Throws<ArgumentOutOfRangeException>(() => new XfdfContainer(XfdfContainerType.Transmittal, id));
        }
    }
}
