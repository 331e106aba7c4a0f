/*
 * Gives package subtypes value equality over Id, Name and PackageType, with a hash code built from
 * the same three fields.
 */
using System;
using EbEnum = BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWPackageSubtype
    {
        public Guid Id;
        public string Name;
        public EbEnum.PackageType PackageType;


        public override bool Equals(object obj)
        {
            var other = obj as PWPackageSubtype;
            if (other == null)
                return false;
            return Equals(other);
        }

        /// <summary>
        /// The argument must be non-null, because its fields are read directly.
        /// </summary>
        public bool Equals(PWPackageSubtype subtype)
        {
            return Id == subtype.Id
                && Name == subtype.Name
                && PackageType == subtype.PackageType;
        }

        public override int GetHashCode()
        {
            // By operator precedence this is (Id hash × 397 + Name hash) XOR PackageType hash, and
            // it requires Name to be non-null.
            return Id.GetHashCode()*397 + Name.GetHashCode() ^ PackageType.GetHashCode();
        }
    }
}
