/*
 * Turns the project's enum values into display text and image paths for WPF data binding. Each
 * converter class implements IValueConverter with a Convert that checks the boxed value's runtime
 * type and switches over the enum members. Each case returns either a localized string or a
 * resource path. Anything unmatched falls through to an empty string or a fallback image. Most
 * converters also keep one static instance behind a static GetName or GetImage, so code outside
 * XAML can reuse the same mapping. ConverterHelper sits on top: it routes any boxed enum to the
 * matching GetName by its exact type and uses ToString for other enums.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;

using PwdiProject;

namespace PwdiProjectPresentation.Converters
{
    #region eTransmit Folder Role
    /// <summary>
    /// Maps a FolderRole to its localized caption, serving both as a binding converter and, through
    /// GetName, as the FolderRole branch of ConverterHelper.
    /// </summary>
    public class FolderRoleToStringConverter : IValueConverter
    {
        /// <summary>
        /// Single shared instance behind GetName; the converter holds no fields, so one object can
        /// serve every call.
        /// </summary>
        private static FolderRoleToStringConverter _instance = new FolderRoleToStringConverter();

        /// <summary>
        /// targetType, parameter and culture are never read, so the result depends only on value.
        /// Null, a value of another type, or a FolderRole number with no case below all yield the
        /// empty string rather than throwing, so a bound label simply shows nothing.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The is-check also rejects null, so the unboxing cast in the switch cannot throw.
            if ( value is FolderRole )
            {
                switch( (FolderRole)value )
                {
                // eLocationsSet has a caption here but no case in either image converter, so in
                // those it gets the undefined-folder icon.
                case FolderRole.eLocationsSet: { return LocalizedStrings.FolderRoleToStringConverter_Convert_Locations_Set; }
                case FolderRole.WorkingFolder: { return LocalizedStrings.FolderRoleToStringConverter_Convert_Working_Folder; }
                case FolderRole.PublishFolder: { return LocalizedStrings.FolderRoleToStringConverter_Convert_Publish_Folder; }
                case FolderRole.StandardsFolder: { return LocalizedStrings.FolderRoleToStringConverter_Convert_Standards_Folder; }
                case FolderRole.BackupFolder: { return LocalizedStrings.FolderRoleToStringConverter_Convert_Backup_Folder; }
                case FolderRole.ExternalContent: { return LocalizedStrings.FolderRoleToStringConverter_Convert_External_Content_Folder; }
                case FolderRole.ETransmitFolder: { return LocalizedStrings.FolderRoleToStringConverter_Convert_eTransmit_Folder; }
                case FolderRole.FamilyPublishFolder: { return LocalizedStrings.FolderRoleToStringConverter_Convert_Family_Publish_Folder; }
                case FolderRole.FamilySourceFolder: { return LocalizedStrings.FolderRoleToStringConverter_Convert_Family_Source_Folder; }
                // Unlisted FolderRole values leave the switch and reach the shared empty-string
                // return below.
                default:
                    break;
                }
            }

            // An empty string rather than null, so a bound TextBlock renders blank and GetName
            // callers get a non-null string back.
            return "";
        }

        /// <summary>
        /// ConvertBack throws, so this converter, like the others in this file, suits only bindings
        /// that never write back to the source.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Entry point for code with no binding: it forwards to the shared instance with null for
        /// the unused arguments. It takes Object so ConverterHelper can pass a boxed enum directly;
        /// a non-FolderRole argument returns the empty string.
        /// </summary>
        static public string GetName( Object role )
        {
            return _instance.Convert( role, null, null, null) as string;
        }
    }

    /// <summary>
    /// Maps a FolderRole to a 16-pixel icon path. The strings use the WPF pack form
    /// /Assembly;component/Path, which an Image Source binding resolves to a resource compiled into
    /// that assembly.
    /// </summary>
    public class FolderRoleToImageConverter : IValueConverter
    {
        /// <summary>
        /// Every input yields a non-empty path. Listed roles get their own icon, while null, other
        /// types and unlisted roles, eLocationsSet among them, all get the undefined-folder icon.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ( value is FolderRole )
            {
                switch ( (FolderRole) value)
                {
                // Only the file name differs between roles. The same names with a 32 suffix appear
                // in the large-image converter, so a role added here needs a matching case there.
                case FolderRole.WorkingFolder: { return "/PwdiProjectPresentation;component/Images/Locations/folder16.png"; }
                case FolderRole.PublishFolder: { return "/PwdiProjectPresentation;component/Images/Locations/Publish16.png"; }
                case FolderRole.StandardsFolder: { return "/PwdiProjectPresentation;component/Images/Locations/Standards16.png"; }
                case FolderRole.BackupFolder: { return "/PwdiProjectPresentation;component/Images/Locations/Backup16.png"; }
                case FolderRole.ExternalContent: { return "/PwdiProjectPresentation;component/Images/Locations/XrefContent16.png"; }
                case FolderRole.ETransmitFolder: { return "/PwdiProjectPresentation;component/Images/Locations/eTransmit16.png"; }
                case FolderRole.FamilyPublishFolder: { return "/PwdiProjectPresentation;component/Images/Locations/FamPublish16.png"; }
                case FolderRole.FamilySourceFolder: { return "/PwdiProjectPresentation;component/Images/Locations/FamSource16.png"; }
                default:
                    break;
                }
            }

            // Fallback for anything the switch did not match, so an Image bound here always
            // receives a path.
            return "/PwdiProjectPresentation;component/Images/Locations/undeffolder16.png";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Shared instance behind GetImage. It is declared after the methods, but as a static
        /// initializer it runs before any static member of the class is used.
        /// </summary>
        private static FolderRoleToImageConverter _instance = new FolderRoleToImageConverter();

        /// <summary>
        /// Unlike the GetName helpers this takes a typed FolderRole, which is boxed on the call.
        /// The undefined-folder path therefore comes back only for roles that have no case.
        /// </summary>
        static public string GetImage( FolderRole role )
        {
            return _instance.Convert( role, null, null, null) as string;
        }
    }

    /// <summary>
    /// Same mapping as FolderRoleToImageConverter but to the 32-pixel icons, with undeffolder32 as
    /// the fallback. It exposes no static helper, so callers outside XAML must create their own
    /// instance.
    /// </summary>
    public class FolderRoleToLargeImageConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if ( value is FolderRole )
            {
                switch ( (FolderRole) value)
                {
                case FolderRole.WorkingFolder: { return "/PwdiProjectPresentation;component/Images/Locations/folder32.png"; }
                case FolderRole.PublishFolder: { return "/PwdiProjectPresentation;component/Images/Locations/Publish32.png"; }
                case FolderRole.StandardsFolder: { return "/PwdiProjectPresentation;component/Images/Locations/Standards32.png"; }
                case FolderRole.BackupFolder: { return "/PwdiProjectPresentation;component/Images/Locations/Backup32.png"; }
                case FolderRole.ExternalContent: { return "/PwdiProjectPresentation;component/Images/Locations/XrefContent32.png"; }
                case FolderRole.ETransmitFolder: { return "/PwdiProjectPresentation;component/Images/Locations/eTransmit32.png"; }
                case FolderRole.FamilyPublishFolder: { return "/PwdiProjectPresentation;component/Images/Locations/FamPublish32.png"; }
                case FolderRole.FamilySourceFolder: { return "/PwdiProjectPresentation;component/Images/Locations/FamSource32.png"; }
                default:
                    break;
                }
            }

            return "/PwdiProjectPresentation;component/Images/Locations/undeffolder32.png";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion

    #region Discipline Type
    /// <summary>
    /// Maps DisciplineType to its localized caption, with GetName as the static entry that
    /// ConverterHelper uses.
    /// </summary>
    public class EnumDisciplineTypeToStringConverter : IValueConverter
    {
        /// <summary>
        /// Private shared instance; only GetName reaches it, so outside code goes through that
        /// method.
        /// </summary>
        private static EnumDisciplineTypeToStringConverter _instance = new EnumDisciplineTypeToStringConverter();

        /// <summary>
        /// Same contract as FolderRoleToStringConverter.GetName: any Object goes in and the shared
        /// instance converts it, with the empty string for a non-DisciplineType argument.
        /// </summary>
        static public string GetName(Object val)
        {
            return _instance.Convert(val, null, null, null) as string;
        }

        /// <summary>
        /// Undefined is a real case with its own caption here, so the empty string comes back only
        /// for a value of another type, null, or a number outside the listed members.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is DisciplineType)
            {
                switch ((DisciplineType)value)
                {
                    case DisciplineType.Architecture: 
                    {
                        return LocalizedStrings.EnumDesciplineTypeToStringConverter_Convert_Architecture;
                    }
                    case DisciplineType.Electrical: 
                    {
                        return LocalizedStrings.EnumDesciplineTypeToStringConverter_Convert_Electrical;
                    }
                    case DisciplineType.Mechanical: 
                    {
                        return LocalizedStrings.EnumDesciplineTypeToStringConverter_Convert_Mechanical;
                    }
                    case DisciplineType.Other: 
                    {
                        return LocalizedStrings.EnumDesciplineTypeToStringConverter_Convert_Other;
                    }
                    case DisciplineType.Structure: 
                    {
                        return LocalizedStrings.EnumDesciplineTypeToStringConverter_Convert_Structure;
                    }
                    case DisciplineType.Undefined: 
                    {
                        return LocalizedStrings.EnumDesciplineTypeToStringConverter_Convert_Undefined;
                    }
                    default:
                        break;
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion

    #region Information Type
    /// <summary>
    /// Maps InformationType to its localized caption. Its _instance field is public, unlike those
    /// of the FolderRole and DisciplineType converters, so other code can call Convert on it
    /// directly as well as through GetName.
    /// </summary>
    public class EnumInformationTypeToStringConverter : IValueConverter
    {
        public static EnumInformationTypeToStringConverter _instance = new EnumInformationTypeToStringConverter();

        static public string GetName(Object val)
        {
            return _instance.Convert(val, null, null, null) as string;
        }

        /// <summary>
        /// Example: a boxed InformationType.Model3D returns the Model3D resource string. A plain
        /// int of the same numeric value fails the is-check and returns the empty string, because
        /// the test is on the runtime type and not on the number.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is InformationType)
            {
                switch ((InformationType)value)
                {
                    case InformationType.BillOfQuantity: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_BillOfQuantity;
                    }
                    case InformationType.Drawing: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_Drawing;
                    }
                    case InformationType.Model2D: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_Model2D;
                    }
                    case InformationType.Model3D: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_Model3D;
                    }
                    case InformationType.ModelRender: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_ModelRender;
                    }
                    case InformationType.ScheduleOrTable: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_ScheduleOrTable;
                    }
                    case InformationType.Specification: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_Specification;
                    }
                    case InformationType.StructurelCalculation: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_StructureCalculation;
                    }
                    case InformationType.Undefined: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_Undefined;
                    }
                    case InformationType.Visualisation: 
                    {
                        return LocalizedStrings.EnumInformationTypeToStringConverter_Convert_Visualisation;
                    }
                    default:
                        break;
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion

    #region Phase
    /// <summary>
    /// Maps Phase to its localized caption. Its Undefined resource string is also returned by the
    /// Suitability converter, so editing that resource changes both.
    /// </summary>
    public class EnumPhaseToStringConverter : IValueConverter
    {
        public static EnumPhaseToStringConverter _instance = new EnumPhaseToStringConverter();

        static public string GetName(Object val)
        {
            return _instance.Convert(val, null, null, null) as string;
        }

        /// <summary>
        /// Five listed members, each with its own resource; any other input gives the empty string.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is Phase)
            {
                switch ((Phase)value)
                {
                    case Phase.Archive:
                    {
                        return LocalizedStrings.EnumPhaseToStringConverter_Convert_Archive;
                    }
                    case Phase.Published:
                    {
                        return LocalizedStrings.EnumPhaseToStringConverter_Convert_Published;
                    }
                    case Phase.Shared:
                    {
                        return LocalizedStrings.EnumPhaseToStringConverter_Convert_Shared;
                    }
                    case Phase.Undefined:
                    {
                        return LocalizedStrings.EnumPhaseToStringConverter_Convert_Undefined;
                    }
                    case Phase.WorkInProgress:
                    {
                        return LocalizedStrings.EnumPhaseToStringConverter_Convert_WorkInProgress;
                    }
                    default:
                        break;
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion

    #region Role
    /// <summary>
    /// Maps Role to its localized caption, with one case per listed member and a resource key built
    /// from the member name.
    /// </summary>
    public class EnumRoleToStringConverter : IValueConverter
    {
        public static EnumRoleToStringConverter _instance = new EnumRoleToStringConverter();

        static public string GetName(Object val)
        {
            return _instance.Convert(val, null, null, null) as string;
        }

        /// <summary>
        /// A Role member without a case falls through to the empty string, so adding a member needs
        /// both a new case and a new resource entry.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is Role)
            {
                switch ((Role)value)
                {
                    
                    case Role.Architect:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Architect;
                    }
                    case Role.Building_Surveyor:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Building_Surveyor;
                    }
                    case Role.Civil_Engineer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Civil_Engineer;
                    }
                    case Role.Client:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Client;
                    }
                    case Role.Contractor:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Contractor;
                    }
                    case Role.Drainage_Highways_Engineer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Drainage_Highways_Engineer;
                    }
                    case Role.Electrical_Engineer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Electrical_Engineer;
                    }
                    case Role.Facilities_Manager:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Facilities_Manager;
                    }
                    case Role.General:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_General;
                    }
                    case Role.Geographical_and_Land_Surveyor:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Geographical_and_Land_Surveyor;
                    }
                    case Role.Heating_and_Ventilation_Designer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Heating_and_Ventilation_Designer;
                    }
                    case Role.Interior_Designer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Interior_Designer;
                    }
                    case Role.Landscape_Architect:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Landscape_Architect;
                    }
                    case Role.Mechanical_Engineer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Mechanical_Engineer;
                    }
                    case Role.Public_Health_Engineer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Public_Health_Engineer;
                    }
                    case Role.Quantity_Surveyor:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Quantity_Surveyor;
                    }
                    case Role.Specialist_Designer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Specialist_Designer;
                    }
                    case Role.Structural_Engineer:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Structural_Engineer;
                    }
                    case Role.Subcontractor:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Subcontractor;
                    }
                    case Role.Town_and_Country_Planner:
                    {
                        return LocalizedStrings.EnumRoleToStringConverter_Convert_Town_and_Country_Planner;
                    }

                    default:
                        break;
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion
    
    #region Mapping Type
    /// <summary>
    /// Maps MappingType to its localized caption.
    /// </summary>
    public class EnumMappingTypeToStringConverter : IValueConverter
    {
        public static EnumMappingTypeToStringConverter _instance = new EnumMappingTypeToStringConverter();

        static public string GetName(Object val)
        {
            return _instance.Convert(val, null, null, null) as string;
        }

        /// <summary>
        /// Only DocumentToEnvironment and ProjectToDocument have captions; any other MappingType
        /// number, another type or null gives the empty string.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is MappingType)
            {
                switch ((MappingType)value)
                {
                    case MappingType.DocumentToEnvironment:
                    {
                        return LocalizedStrings.EnumMappingTypeToStringConverter_Convert_Document_to_Environment_Mapping;
                    }
                    case MappingType.ProjectToDocument:
                    {
                        return LocalizedStrings.EnumMappingTypeToStringConverter_Convert_Project_to_Document_Mapping;
                    }
                    default:
                        break;
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion

    #region Suitability
    /// <summary>
    /// Maps Suitability codes to localized captions, with the same shared-instance GetName pattern
    /// as the other enum converters.
    /// </summary>
    public class EnumSuitabilityToStringConverter : IValueConverter
    {
        public static EnumSuitabilityToStringConverter _instance = new EnumSuitabilityToStringConverter();

        static public string GetName(Object val)
        {
            return _instance.Convert(val, null, null, null) as string;
        }

        /// <summary>
        /// The type is written here as PwdiProject.Suitability, while ConverterHelper names it
        /// through the using directive; both refer to the enum in that namespace.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is PwdiProject.Suitability)
            {
                switch ((PwdiProject.Suitability)value)
                {
                    // Undefined returns the Phase converter's Undefined resource rather than a
                    // Suitability-specific one, so both enums show the same text for it.
                    case PwdiProject.Suitability.Undefined:
                    {
                        return LocalizedStrings.EnumPhaseToStringConverter_Convert_Undefined;
                    }
                    case PwdiProject.Suitability.SO:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_SO;
                    }
                    case PwdiProject.Suitability.S1:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_S1;
                    }
                    case PwdiProject.Suitability.S2:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_S2;
                    }
                    case PwdiProject.Suitability.S3:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_S3;
                    }
                    case PwdiProject.Suitability.S4:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_S4;
                    }
                    case PwdiProject.Suitability.D1:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_D1;
                    }
                    case PwdiProject.Suitability.D2:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_D2;
                    }
                    case PwdiProject.Suitability.D3:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_D3;
                    }
                    case PwdiProject.Suitability.D4:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_D4;
                    }
                    case PwdiProject.Suitability.A:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_A;
                    }
                    case PwdiProject.Suitability.B:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_B;
                    }
                    case PwdiProject.Suitability.C:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_C;
                    }
                    case PwdiProject.Suitability.AB:
                    {
                        return LocalizedStrings.EnumSuitabilityToStringConverter_Convert_AB;
                    }
                    
                    default:
                        break;
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion

    /// <summary>
    /// Gives callers the same caption the UI shows for an enum value without their having to know
    /// which converter applies.
    /// </summary>
    public class ConverterHelper
    {
        /// <summary>
        /// Matching is by exact runtime type, so the order of the checks does not matter. enumVal
        /// must be non-null, since GetType is called on it first. Example: Phase.Archive goes to
        /// EnumPhaseToStringConverter.GetName and returns the Archive resource, while
        /// DayOfWeek.Monday has no branch and returns "Monday".
        /// </summary>
        public static string GetEnumDisplayValue(object enumVal)
        {
            // Non-enum values such as strings or numbers give an empty string rather than their
            // ToString text.
            if (!enumVal.GetType().IsEnum)
            {
                return string.Empty;
            }

            string ret = string.Empty;
            if (typeof(Role) == enumVal.GetType())
            {
                ret = EnumRoleToStringConverter.GetName(enumVal);
            }
            else if (typeof(Phase) == enumVal.GetType())
            {
                ret = EnumPhaseToStringConverter.GetName(enumVal);
            }
            else if(typeof(InformationType) == enumVal.GetType())
            {
                ret = EnumInformationTypeToStringConverter.GetName(enumVal);
            }
            else if (typeof(FolderRole) == enumVal.GetType())
            {
                ret = FolderRoleToStringConverter.GetName(enumVal);
            }
            else if (typeof(DisciplineType) == enumVal.GetType())
            {
                ret = EnumDisciplineTypeToStringConverter.GetName(enumVal);
            }
            else if(typeof(MappingType) == enumVal.GetType())
            {
                ret = EnumMappingTypeToStringConverter.GetName(enumVal);
            }
            else if (typeof(Suitability) == enumVal.GetType())
            {
                ret = EnumSuitabilityToStringConverter.GetName(enumVal);
            }
            else
            {
                // Enums with no converter fall back to the member name, or to the number if the
                // value matches no member.
                ret = enumVal.ToString();
            }
            return ret;
        }
    }
}
