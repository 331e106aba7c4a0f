/*
 * Matrix row entity whose Data holds JSON, parsed once and cached by GetParsedData.
 */
using Newtonsoft.Json;
using WSGSharp;
using BTSTypes.Objects;

namespace BTSTypes
{
  public class DxMatrixRow : BtsEntity
  {
    private DxMRowData m_parsedData = null;

    [RelatedClass("DxM_DxMRows", "DxM", Direction.Backward, false)]
    public DxMatrix Matrix { get; set; }
    public string PurposeName { get; set; }

    public string RowName { get; set; }

    public string Data { get; set; }

    /// <summary>
    /// Never returns null: null or empty Data, or JSON that yields null such as "null", gives a new
    /// empty DxMRowData, which is then cached.
    /// </summary>
    public DxMRowData GetParsedData()
    {
      if (m_parsedData == null)
      {
        if (!string.IsNullOrEmpty(Data))
        {
          m_parsedData = JsonConvert.DeserializeObject<DxMRowData>(Data);
        }
        if (m_parsedData == null)
        {
          m_parsedData = new DxMRowData();
        }
      }

      return m_parsedData;
    }
  }
}
