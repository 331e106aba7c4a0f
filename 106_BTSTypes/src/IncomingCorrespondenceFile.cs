using WSGSharp;

namespace BTSTypes
{
  /// <summary>
  /// Link entity joining one file to one incoming correspondence.
  /// </summary>
  public class IncomingCorrespondenceFile: BtsEntity
  {
    [RelatedClass("File_IncCorrFls", "File", Direction.Backward, false)]
    public File File { get; set; }

    [RelatedClass("IncCorr_IncCorrFls", "IncCorr", Direction.Backward, false)]
    public IncomingCorrespondence Correspondence { get; set; }
  }
}
