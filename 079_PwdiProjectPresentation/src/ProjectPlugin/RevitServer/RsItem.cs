/*
 * Named items that carry a path and a full path; RFolder and RDocument add no members and only
 * mark the kind of item.
 */
using PwdiProject;

namespace ProjectPlugin.RevitServer
{
   public class RsItem : NamedObject
   {
      public string Path { get; set; }
      public string FullPath { get; set; }
   }
   public class RFolder : RsItem
   {
   }
   public class RDocument : RsItem
   {
   }
}
