/*
 * Declares two integer-backed enums: one sorting drawing documents and linked or imported files
 * into kinds, the other naming an operation kind with None as zero.
 */
using System;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel.Design.Serialization;

namespace DS 
{
	/// <summary>
	/// Enum defining a drawing document type.
	/// </summary>
	public enum DocType
	{	
		/// <summary>
		/// Zero is the default value of a DocType field, so an unset value reads as Unknown.
		/// </summary>
		Unknown	= 0, // Unknown document
		Project = 1,		
		ProjTemplate = 2,
		Family = 3,
		FamilyTemplate = 4,
		CentralFile = 5,
		LocalCopy = 6,
		ConceptualMass = 7,
		TitleBlock = 8,
		AnnotationSymbol = 9,
		BuildingComp = 10,
		IFC = 11,
		FamilyLib = 12,
		GroupLib = 13,
		ViewLib = 14,
		RVTLink = 15,
		CADLink = 16,
		MarkupLink = 17,
		Block = 18,
		Permission = 19,
        Image = 20,
        ExportLayers = 21,
        Decal = 22,
        TextFile = 23,
        LinetypesFile = 24,
        PatternsFile = 25,
        LibraryFile = 26,
        RevitType = 27,
        ImportView2D = 28,
        GbXML = 29,
        DGNSeed = 30,
        ImportIFC = 31
    }

    /// <summary>
    /// Defines the actual operation in ocde of HandleRevitFile.
    /// </summary>
    public enum ARecType
    {
        /// <summary>
        /// Zero is the default value, so an unset ARecType reads as None.
        /// </summary>
        None = 0,
        SaveToCF = 1,
        LoadFromCF = 2,
        CreateLC = 3,
        CreateCF = 4
    }
}
