/*
 * Binding of a file to a source location, with a revision and a flag marking the source binding.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
  public class FileBinding: BtsEntity
  {
    public string BindingUrl { get; set; }
    public FileSourceType BindingType { get; set; }
    public bool IsSource { get; set; }
    public int Revision { get; set; }

    [RelatedClass("File_BF", "File", Direction.Backward, false)]
    public File File { get; set; }
  }
}
