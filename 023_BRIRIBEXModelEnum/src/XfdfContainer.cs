/*
 * Pairs a container type, limited to ProjectCorrespondence or PackagesList, with a non-empty Guid,
 * and round-trips the pair through text of the form "<type number>--<guid>". The constructor
 * validates before assigning, so each instance holds an accepted pair. Parse splits the text and
 * builds through that constructor, and TryParse turns any failure into false.
 */
using System;
using System.Globalization;

namespace BRIRIBEX.Model.Enum
{
    public class XfdfContainer
    {
        #region Properties

        public Guid ContainerId { get; }

        public XfdfContainerType ContainerType { get; }

        #endregion

        public XfdfContainer(XfdfContainerType containerType, Guid containerId)
        {
            Validate(containerType, containerId);

            ContainerId = containerId;
            ContainerType = containerType;
        }

        #region Methods

        /// <summary>
        /// The type is written as its invariant integer, so type value 2 gives "2--" followed by
        /// the hyphenated Guid, which Parse reads back.
        /// </summary>
        public override string ToString() =>
            ((int) ContainerType).ToString(CultureInfo.InvariantCulture) + "--" + ContainerId;

        private static void Validate(XfdfContainerType containerType, Guid containerId)
        {
            if (containerType != XfdfContainerType.ProjectCorrespondence &&
                containerType != XfdfContainerType.PackagesList)
                throw new ArgumentOutOfRangeException(nameof(containerType));

            if (containerId == Guid.Empty)
                throw new ArgumentOutOfRangeException(nameof(containerId));
        }

        public static XfdfContainer Parse(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                throw new ArgumentNullException(nameof(value));

            // Extra "--" separators produce more than two parts, and the text is rejected.
            var idParts = value.Split(new[] {"--"}, StringSplitOptions.None);
            if (idParts.Length != 2)
                throw new ArgumentException(
                    "Format is not valid. Should be two parts splitted by '--'. Current value: " + value);

            // Accepts either the number that ToString writes or a member name; unknown names throw
            // here, and disallowed types fail later in the constructor.
            var containerType = (XfdfContainerType) System.Enum.Parse(typeof(XfdfContainerType), idParts[0]);
            if (!Guid.TryParse(idParts[1], out var containerId))
                throw new ArgumentOutOfRangeException(nameof(value));

            return new XfdfContainer(containerType, containerId);
        }

        public static bool TryParse(string value, out XfdfContainer result)
        {
            result = null;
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
