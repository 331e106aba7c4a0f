/*
 * Pairs an extension with a description; for example, Ext ".dwg" and Description "Drawing" give
 * "Drawing (*.dwg)".
 */
namespace PwdiProjectPresentation.Browsers
{
   public class PublishTypeDescr
   {
      public string Ext { get; set; }
      public string Description { get; set; }
      public string DescriptionWithExt { get { return string.Format("{0} (*{1})", Description, Ext); } }
   }
}
