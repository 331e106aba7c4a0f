namespace PWRevitIntegr
{
  using Autodesk.Revit.DB;
  using Autodesk.Revit.Attributes;

  using DS;

  /// <summary>
  /// The External Application interface implementation.
  /// It is a user command for DWF/PDF/Image attachment
  /// </summary>
  public class AttachPDF : AttachDWFReference
  {
    /// <summary>
    /// The class constructor.
    /// </summary>
    public AttachPDF() :
      base(56281, "ID_LINK_PDF")
    { //IDM_LINK_PDF
    }
    public override DocType LinkType { get { return DocType.PDF; } }
  }

  /// <summary>
  /// The External Application interface implementation.
  /// It is a user command for DWF/PDF/Image attachment
  /// </summary>
  public class AttachImage : AttachDWFReference
  {
    /// <summary>
    /// The class constructor.
    /// </summary>
    public AttachImage() :
      base(56282, "ID_LINK_IMAGE")
    { //IDM_LINK_IMAGE
    }
    public override DocType LinkType { get { return DocType.Image; } }
  }
}
