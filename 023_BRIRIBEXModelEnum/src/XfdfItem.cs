/*
 * Applies the same scheme as XfdfContainer to items: an XfdfItemType limited to Packages or
 * Common, plus a non-empty Guid, written and parsed as "<type number>--<guid>".
 */
using System;
using System.Globalization;

namespace BRIRIBEX.Model.Enum
{
    public class XfdfItem
    {
        #region Properties

        public Guid ItemId { get; }

        public XfdfItemType ItemType { get; }

        #endregion

        public XfdfItem(XfdfItemType itemType, Guid itemId)
        {
            // Validation runs before assignment, so a failing pair never produces an instance.
            Validate(itemType, itemId);

            ItemId = itemId;
            ItemType = itemType;
        }

        #region Methods

        public override string ToString() => ((int) ItemType).ToString(CultureInfo.InvariantCulture) + "--" + ItemId;

        private static void Validate(XfdfItemType itemType, Guid itemId)
        {
            if (itemType != XfdfItemType.Packages && itemType != XfdfItemType.Common)
                throw new ArgumentOutOfRangeException(nameof(itemType));

            if (itemId == Guid.Empty)
                throw new ArgumentOutOfRangeException(nameof(itemId));
        }

        public static XfdfItem Parse(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                throw new ArgumentNullException(nameof(value));

            // Split keeps empty entries, so "--abc" yields an empty first part that Enum.Parse
            // rejects.
            var idParts = value.Split(new[] {"--"}, StringSplitOptions.None);
            if (idParts.Length != 2)
                throw new ArgumentException(
                    "Format is not valid. Should be two parts splitted by '--'. Current value: " + value);

            var itemType = (XfdfItemType) System.Enum.Parse(typeof(XfdfItemType), idParts[0]);
            // A Guid in any format that Guid.TryParse accepts passes here, not only the form that
            // ToString writes.
            if (!Guid.TryParse(idParts[1], out var itemId))
                throw new ArgumentOutOfRangeException(nameof(value));

            return new XfdfItem(itemType, itemId);
        }

        public static bool TryParse(string value, out XfdfItem result)
        {
            result = null;
            // Every exception from Parse, including ArgumentNullException for blank input, becomes
            // false, with result left null.
            try
            {
                result = Parse(value);
                return true;
            }
            catch
            {
                return false;
            }
        }

        #endregion
    }
}
