namespace Bentley.Deliverables.Common {
    /// <summary>    A file descriptor model.</summary>
    public class FileDescriptor {
        /// <summary>    Gets or sets the URL address of the BLOB.</summary>
        /// <value>    The URI address of the BLOB.</value>
        public string BlobAddress {
            get;
            set;
        }

        /// <summary>    Gets or sets the item key.</summary>
        /// <value>    The item key.</value>
        public string ItemKey {
            get;
            set;
        }

        /// <summary>    Gets or sets the path to the file.</summary>
        /// <value>    The path.</value>
        public string Path {
            get;
            set;
        }

        /// <summary>    Gets the key, given by either the BlobAddress or the ItemKey.</summary>
        ///
        /// <returns>    The key value.</returns>
        public string GetKey() {
            return ItemKey != null ? ItemKey : BlobAddress;
        }
    }
}
