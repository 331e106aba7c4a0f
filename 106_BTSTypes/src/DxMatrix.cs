/*
 * Maps a matrix entity and its links to a project, file, participants and rows. ExtendedData holds
 * JSON that GetParsedData turns into a DxMatrixExtendedData on first use and caches in
 * m_parsedData.
 */
using System;
using Newtonsoft.Json;
using BTSTypes.Objects;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
  public class DxMatrix : BtsEntity
  {
    /// <summary>
    /// Holds the parsed ExtendedData; it stays null until GetParsedData succeeds.
    /// </summary>
    private DxMatrixExtendedData m_parsedData = null;

    [RelatedClass("Proj_DxMs", "Proj", Direction.Backward, false)]
    public Project Project { get; set; }

    [RelatedClass("File_DxMs", "File", Direction.Backward, false)]
    public File File { get; set; }
    public DateTime CreatedDate { get; set; }

    [RelatedClass("ProjParticipant_DxMs_CreatedBy", "ProjParticipant", Direction.Backward, false)]
    public ProjectParticipant CreatedBy { get; set; }

    public DateTime? DeactivatedDate { get; set; }

    [RelatedClass("ProjParticipant_DxMs_DeactivatedBy", "ProjParticipant", Direction.Backward, false)]
    public ProjectParticipant DeactivatedBy { get; set; }
    public bool IsActive { get; set; }

    [RelatedClass("DxM_DxMRows", "DxMRow", Direction.Forward, false)]
    public DxMatrixRow[] Rows { get; set; }
    
    public string ExtendedData { get; set; }

    public string FirstAttrName { get; set; }

    public string Text { get; set; }

    public string FoundBy { get; set; }
    public DateTime? FoundDate { get; set; }
    public PackageQuestionPriority Priority { get; set; }
    public DateTime? LastValidationDate { get; set; }

    /// <summary>
    /// Returns null without caching when ExtendedData is null, empty or whitespace. After a first
    /// successful parse the cached object is returned, even if ExtendedData is later reassigned.
    /// </summary>
    public DxMatrixExtendedData GetParsedData()
    {
      if (m_parsedData != null)
      {
        return m_parsedData;
      }
      if (string.IsNullOrWhiteSpace(ExtendedData))
      {
        return null;
      }

      m_parsedData = JsonConvert.DeserializeObject< DxMatrixExtendedData>(ExtendedData);
      
      return m_parsedData;
    }
  }
}
