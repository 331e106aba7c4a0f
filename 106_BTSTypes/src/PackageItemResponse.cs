/*
 * Response record holding a comment and a nullable commit date.
 */
using System;

namespace BTSTypes
{
    public class PackageItemResponse : BtsEntity
    {
        public string Comment { get; set; }

        public DateTime? CommitedDate { get; set; }
    }
}
