/*
 * Project summary for outgoing packages, with the same members as the draft and incoming variants,
 * including its own nested PackageSubtype type. PackageSubtypes starts empty, so reading it never
 * meets null unless it was set to null.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Collections.Generic;

namespace BTSTypes.Objects
{
    public class OutgoingProjectInfo
    {
        public Guid Id { get; set; }

        public string Name { get; set; }

        public string Code { get; set; }

        public bool IsEnabled { get; set; }

        public string BentleyConnectKey { get; set; }

        public ICollection<PackageSubtype> PackageSubtypes { get; set; } = new List<PackageSubtype>();

        public class PackageSubtype
        {
            public Guid Id { get; set; }

            public string Name { get; set; }

            public PackageType PackageType { get; set; }
        }
    }
}
