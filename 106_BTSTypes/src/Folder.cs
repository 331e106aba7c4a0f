using WSGSharp;
using BRIRIBEX.Model.Enum;
using System;

namespace BTSTypes
{
  /// <summary>
  /// Folder entity with a name, package folder type and deleted flag.
  /// </summary>
  public class Folder : BtsEntity
  {
    public string Name { get; set; }
    public PackageFolderType Type { get; set; }
    public bool IsDeleted { get; set; }
  }
}
