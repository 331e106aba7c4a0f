/*
 * File record with location, size, revision and source type, plus its bindings and the package
 * item response files that reference it.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
  public class File : BtsEntity
  {
    public string Name { get; set; }
    public string Url { get; set; }
    public FileType? Type { get; set; }
    public long Size { get; set; }
    public int? Revision { get; set; }
    public FileSourceType SourceType { get; set; }
    public string ThumbnailUrl { get; set; }

    /// <summary>
    /// Forward relationship from a file to its bindings.
    /// </summary>
    [RelatedClass("File_BF", "BF", Direction.Forward, false)]
    public FileBinding[] Bindings { get; set; }

    [RelatedClass("File_IPItemRespFile", "IPItemRespFile")]
    public IncomingPackageItemResponseFile[] IncomingPackageItemResponseFiles { get; set; }

    [RelatedClass("File_OPItemRespFile", "OPItemRespFl")]
    public OutgoingPackageItemResponseFile[] OutgoingPackageItemResponseFiles { get; set; }
  }
}
