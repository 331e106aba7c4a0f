/*
 * Validation rules that each inspect one data shortcut or project view model and append
 * ValidationError entries, each with a message, a severity and usually a resolution tip, to a list
 * the caller supplies. Each rule returns without adding anything when the object is not the view
 * model type it checks. Several rules compare the object against the other items passed as
 * context, so the caller must pass the full set of shortcut view models for the duplicate and
 * cross-reference checks. At startup, App hooks a process-wide handler that shows any unhandled
 * exception and closes with exit code -1, then installs a CivilDmsProvider as the DMS that
 * WDManager uses.
 */
using Bentley.DSProjectEditor;
using DmsApi;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Bentley.DSProjectEditor
{
     /// <summary>
     /// Warns only when a shortcut records a parent alignment path but GetParent cannot resolve it;
     /// shortcuts with no path are never checked.
     /// </summary>
     public class ParentAlignRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            DatashortcutViewModel ds=obj as DatashortcutViewModel;
            if(ds==null)
                return;
            if (string.IsNullOrEmpty(ds.DataShortcut.ParentAlignmentPath))
                return;
            if (ds.DataShortcut.GetParent()==null)
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Parent_Alignment_could_not_be_resolved + (!string.IsNullOrEmpty(ds.DataShortcut.ParentAlignmentName) ? Localisation.ParentAlignRule_Validate___Last_used_alignment__ + ds.DataShortcut.ParentAlignmentName : ""),
                    ErrorSeverity = ErrorSeverity.Warning,
                    ResolutionTip = Localisation.Use__Tools__Select_parent_alignment__to_setup_the_parent_document,
                    Rule = this
                });
            
        }
        /// <summary>
        /// Returns true if the validator found errors, meaning Datashortcut is broken
        /// </summary>
        public static bool IsShortcutBroken(DatashortcutViewModel dsvm)
        {
            // A null context is acceptable here because this rule's Validate never reads context;
            // any warning at all counts as a broken shortcut.
            var rule=new ParentAlignRule();
            var errors=new List<ValidationError>();
            rule.Validate(dsvm, null,errors);
            return errors.Any();
       }
    }

    public class ModelRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            DatashortcutViewModel ds = obj as DatashortcutViewModel;
            if (ds == null)
                return;
            // A ModelId of zero or below gets a warning and stops, so the duplicate check below
            // runs only for positive ids.
            if (ds.DataShortcut.ModelId <= 0)
            {
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Model_Id_is_not_specified,
                    ErrorSeverity = ErrorSeverity.Warning,
                    ResolutionTip = Localisation.ModelRule_Validate_Use__Repair__Resolve_Model_Id_issues__to_resolve_this_issue,
                    Rule=this
                });
                return;
            }
            // Cast throws if context holds anything other than DatashortcutViewModel. Every item
            // with the same ModelId is collected and the validated object is removed, so anything
            // left is a duplicate; if three shortcuts share ModelId 7, each of them gets its own
            // error when validated.
            List<DatashortcutViewModel>  list=context.Cast<DatashortcutViewModel>().Where(d => d.DataShortcut.ModelId == ds.DataShortcut.ModelId).ToList();
            list.Remove(ds);
            if (list.Any())
            {
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Model_Id_is_duplicated,
                    ResolutionTip = Localisation.ModelRule_Validate_Use__Repair__Resolve_Model_Id_issues__to_resolve_this_issue,
                    ErrorSeverity = ErrorSeverity.Error,
                    Rule=this
                });
            }
         }
    }

    public class NameRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            DatashortcutViewModel ds = obj as DatashortcutViewModel;
            if (ds == null)
                return;
            // Names count as duplicated only within the same shortcut Type, so two shortcuts of
            // different types may share a name; the d != ds test keeps the object from matching
            // itself.
            if (context.Cast<DatashortcutViewModel>().Where(d => d.DataShortcut.Type==ds.DataShortcut.Type && d.Name==ds.Name && d!=ds).Any())
                errors.Add(new ValidationError()
                {
                    Object = ds,
                    Message = Localisation.Data_Shortcut_name_is_duplicated,
                    ErrorSeverity = ErrorSeverity.Error,
                    ResolutionTip = Localisation.Delete_or_rename_duplicated_Data_Shortcut,
                    Rule=this
                });
        }
    }

    public class SourceFileSetRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            DatashortcutViewModel ds = obj as DatashortcutViewModel;
            if (ds == null)
                return;
            // The project document's references are matched on MasterModelId. The checks below run
            // in order, and each one that fails returns, so at most one error is added per
            // shortcut.
            var refs = ds.ProjectViewModel.Document.References.ReferenceInformation.Where(r => r.MasterModelId == ds.DataShortcut.ModelId).ToList();
            if (!refs.Any())
            {
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Data_Shortcut_refernece_not_set_to_Source_document,
                    ErrorSeverity = ErrorSeverity.Error,
                    ResolutionTip = Localisation.SourceFileSetRule_Validate_Use__Repair__Resolve_missing_set__or__Repair__Find_Sources__to_resolve_this_issue,
                    Rule=this
                });
                return;
            }

            // More than one reference is only a warning and has no resolution tip.
            if (refs.Count > 1)
            {
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Multiple_refernces_from_Data_Shortcut_is_registered,
                    ErrorSeverity = ErrorSeverity.Warning,
                    Rule=this
                });
                return;
            }
            // Reached only with exactly one reference, whose Odmaid must resolve to an existing
            // moniker.
            if (!ds.ProjectViewModel.GetMoniker(refs.First().Odmaid).IsExistingMoniker())
            {
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Data_Shortcut_refernece_not_set_to_Source_document,
                    ResolutionTip = Localisation.SourceFileSetRule_Validate_Use__Repair__Resolve_missing_set__or__Repair__Find_Sources__to_resolve_this_issue,
                    ErrorSeverity = ErrorSeverity.Error,
                    Rule = this
                });
                return;
            }
            // The weakest finding: the source exists but its Odmaid is not among the project's
            // associated documents, so it is reported as Info and names the project.
            if (!ds.ProjectViewModel.AssociatedDocumentOdmaids.Contains(refs.First().Odmaid))
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Source_document_is_not_associated_with_Project_ + ds.ProjectViewModel.ProjectName,
                    ErrorSeverity = ErrorSeverity.Info,
                    ResolutionTip = Localisation.Associate_the_drawing_with_Project_using_Civil_3D,
                    Rule=this
                });
        }
    }

    public class DatashortcutNameLengthRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            DatashortcutViewModel ds = obj as DatashortcutViewModel;
            if (ds == null)
                return;
            // The XML path limit takes precedence; the name length is checked only when the path
            // is within 250 characters. With a 260-character path and a 120-character name, only
            // the path error is added.
            if (ds.DataShortcut.XmlFilename.Length>250)
                errors.Add(new ValidationError()
                {
                    Object = ds,
                    Message = Localisation.Data_Shortcut_xml_path_is_longer_than_250_characters_for_this_user,
                    ResolutionTip = Localisation.Make_Data_Shortcut_Name_or_Project_Name_or_Working_directory_path_shorter_,
                    ErrorSeverity = ErrorSeverity.Error,
                    Rule = this
                });
            else if (ds.DataShortcut.Name.Length>100)
                errors.Add(new ValidationError()
                {
                    Object = ds,
                    Message = Localisation.Data_Shortcut_Name_is_longer_than_100_characters,
                    ResolutionTip = Localisation.Make_Data_Shortcut_Name_shorter_,
                    ErrorSeverity = ErrorSeverity.Warning,
                    Rule = this
                });
        }
    }

    public class MasterIsSourceRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            DatashortcutViewModel ds = obj as DatashortcutViewModel;
            if (ds == null) return;
            // Shortcuts without a source document are skipped.
            if (string.IsNullOrEmpty(ds.SourceOdmaid)) return;
            // Finds every shortcut in context that has a reference whose master is this shortcut's
            // source document, meaning that document also consumes other shortcuts. The validated
            // shortcut itself is included if it matches.
            var conflicts=context.Cast<DatashortcutViewModel>().Where(d => d.ReferencesToThisShortcut.Any(ri => ri.MasterOdmaid==ds.SourceOdmaid)).ToList();
            if (conflicts.Any())
                errors.Add(new ValidationError()
                {
                    Object = ds,
                    Message = Localisation.MasterIsSourceRule_Validate_Source_document_references_other_Data_Shortcut_s___ + string.Join(", ", conflicts.Select(d => d.Name).Distinct()),
                    ErrorSeverity = ErrorSeverity.Info,
                    ResolutionTip = string.Format(Localisation.MasterIsSourceRule_Validate_Extract_Data_Shortcut___0___to_another_document,ds.Name),
                    Rule = this
                });
        }
    }

    /// <summary>
    /// Validates a ProjectViewModel rather than a shortcut: every reference into the project must
    /// point to a ModelId that still exists among the project's items.
    /// </summary>
    public class MastersToProjectShortcutsRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            ProjectViewModel ds = obj as ProjectViewModel;
            if (ds == null) return;

            foreach (var refItem in ds.ReferencesToProject)
            {
                // References to the project's own model id are skipped because they do not point
                // to a shortcut item.
                if (refItem.ModelId==CivilDmsProvider.Project_ModelID) continue;
                if (ds.Project.Items.FirstOrDefault(dsi => dsi.ModelId==refItem.ModelId)==null)
                {
                    var sourceMoniker=refItem.MasterOdmaid.GetMoniker();
                    // The subject name is the source file name followed by its version suffix. One
                    // warning is added per missing reference, so the same source document can
                    // appear more than once.
                    var sourceName = sourceMoniker.GetFileName() + refItem.MasterOdmaid.GetVersionSuffix();
                      errors.Add(new ValidationError()
                      {
                            Object = obj,
                            SubjectName = sourceName,
                            SubjectMoniker=sourceMoniker,
                            Message = Localisation.The_project_is_missing_some_items_originally_referenced_by,
                            ErrorSeverity = ErrorSeverity.Warning,
                            ResolutionTip=Localisation.You_should_open_this_project_in_Autodesk_Civil_3D_to_resolve_missing_references,
                            Rule=this
                      });
                }
            }

        }
    }

    // Interaction logic for App.xaml
    public partial class App : Application
    {

        public App()
        {
            // The handler is registered before the DMS provider is created, so exceptions that
            // escape afterwards still reach it.
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);
            CivilDataShortcut.WDManager.Dms = new CivilDmsProvider();
        }

        void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            MessageBox.Show(e.ExceptionObject.ToString(), "Unhandled exception, application will be closed", MessageBoxButton.OK, MessageBoxImage.Hand);
            // The exit code -1 follows the message box, so the process ends only after the user
            // dismisses it.
            Application.Current.Shutdown(-1);
        }
    }
}
