using System;

namespace TransmittalTypes
{
    public class PWTrFolder
    {
        public string Uri;

        public int Id;

        /// <summary>
        /// ID of the parent folder
        /// </summary>
        public int ParentId;

        public string Name;
    }
}
