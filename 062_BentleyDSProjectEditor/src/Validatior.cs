/*
 * Rule-based validation. Validatior holds a static map from an object's exact runtime type to an
 * ordered list of rules, filled once by its static constructor. Validate runs each rule for that
 * type, and every rule appends its ValidationError entries to one shared list. Types with no
 * rules, including subclasses of registered types, get an empty list. SourceFileValidationRule
 * reports a deleted or missing source file for a data shortcut view model, and IsShortcutBroken
 * also runs it on its own.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;


namespace Bentley.DSProjectEditor
{
    public class ValidationRule
    {
        public Type TargetType { get; set; }

        /// <summary>
        /// The base rule reports nothing, and subclasses add zero or more errors to the given list.
        /// </summary>
        public virtual void Validate(Object obj,IEnumerable context,IList<ValidationError> errors)
        {
        }
    }
    public class ValidationError
    {
        public string Message { get; set; }
        public object Object { get; set; }
        public string SubjectName { get; set; }
        public string SubjectMoniker { get; set; }
        public bool IsSubjectVisible { get { return !string.IsNullOrEmpty(SubjectName); } }
        public ErrorSeverity ErrorSeverity { get; set; }
        public string ResolutionTip { get; set; }
        public string PossibleImpactTip { get; set; }
        public ValidationRule Rule { get; set; }
    }
    public class Validatior
    {
        private static Dictionary<Type, List<ValidationRule>> TypeToRule = new Dictionary<Type, List<ValidationRule>>();
        /// <summary>
        /// Appends to the type's existing list or starts a new one, so the rules for a type keep
        /// their registration order.
        /// </summary>
        private static void Add(Type type, ValidationRule rule)
        {
            if (TypeToRule.ContainsKey(type))
                TypeToRule[type].Add(rule);
            else
            {
                var l = new List<ValidationRule>();
                l.Add(rule);
                TypeToRule.Add(type, l);
            }
        }
        static Validatior()
        {
            // Rules run in this order for each DatashortcutViewModel, and one project-level rule
            // is registered for ProjectViewModel.
            Add(typeof(DatashortcutViewModel), new SourceFileValidationRule());
            Add(typeof(DatashortcutViewModel), new ParentAlignRule());
            Add(typeof(DatashortcutViewModel), new ModelRule());
            Add(typeof(DatashortcutViewModel), new NameRule());
            Add(typeof(DatashortcutViewModel), new SourceFileSetRule());
            Add(typeof(DatashortcutViewModel), new DatashortcutNameLengthRule());
            Add(typeof(DatashortcutViewModel), new MasterIsSourceRule());

            Add(typeof(ProjectViewModel), new MastersToProjectShortcutsRule());
        }
        static public List<ValidationError> Validate(object obj, IEnumerable context)
        {
            var ret = new List<ValidationError>();
            // obj must be non-null, since GetType is called on it, and the lookup uses its exact
            // type.
            if (!TypeToRule.ContainsKey(obj.GetType()))
                return ret;

            foreach (var rule in TypeToRule[obj.GetType()])
            {
                rule.Validate(obj, context, ret);
            }
            return ret;
        }
    }
    public class SourceFileValidationRule : ValidationRule
    {
        public override void Validate(object obj, IEnumerable context, IList<ValidationError> errors)
        {
            var dsvm = obj as DatashortcutViewModel;
            if (dsvm == null)
                return;

            // A deleted source gives a warning and returns, so a shortcut gets at most one error
            // from this rule.
            if (dsvm.DataShortcut.IsDeleted)
            {
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Source_file_is_deleted,
                    ErrorSeverity = ErrorSeverity.Warning,
                    ResolutionTip = Localisation.Browse_to_the_correct_Source_file_using_Civil_3D_or_Browse_command,
                    Rule = this
                });
                return;
            }

            // The short-circuit || skips the moniker lookup when ReferenceODMAID is empty. Either
            // case is reported as an error.
            if (string.IsNullOrEmpty(dsvm.DataShortcut.ReferenceODMAID) || !dsvm.ProjectViewModel.GetMoniker(dsvm.DataShortcut.ReferenceODMAID).IsExistingMoniker())
            {
                errors.Add(new ValidationError()
                {
                    Object = obj,
                    Message = Localisation.Source_file_is_missing,
                    ErrorSeverity = ErrorSeverity.Error,
                    ResolutionTip = Localisation.Browse_to_the_correct_Source_file_using_Civil_3D_or_Browse_command,
                    Rule = this
                });
            }
        }

        /// <summary>
        /// Runs only this rule with no context, so a shortcut counts as broken for either the
        /// deleted warning or the missing-file error.
        /// </summary>
        public static bool IsShortcutBroken(DatashortcutViewModel dsvm)
        {
            var rule = new SourceFileValidationRule();
            var l = new List<ValidationError>();
            rule.Validate(dsvm, null, l);
            return l.Any();
        }
    }
}
