namespace DS
{
    /// <summary>
    /// The places of a central file's permission documents in DsDocument.PermissionDocs, in the order of
    /// PermissionFiles.Files: the first (users.dat) is the one whose folder and lock stand for all of them.
    /// </summary>
    internal enum SortedPermissionFiles
    {
        FamilyPDFile = 0
    }
}
