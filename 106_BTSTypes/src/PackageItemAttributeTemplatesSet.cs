/*
 * Data shape for a named, numbered set of package item attribute templates. It has a type, an
 * IsDirty flag and a RelatedClass link to a File; PackageSubtypeTemplatesSet extends it.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;
using System;

namespace BTSTypes
{
    public class PackageItemAttributeTemplatesSet : BtsEntity
    {
        public string Name { get; set; }

        public int SequenceNumber { get; set; }

        public bool IsDirty { get; set; }

        public PackageItemAttributeTemplatesSetType Type { get; set; }

        [RelatedClass("File_PckgItAttrTmplSet", "File", WSGSharp.Direction.ToClass)]
        public File File { get; set; }
    }
}
