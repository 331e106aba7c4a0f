/*
 * Holds an issue class's display name, class name and classification. Equality and hashing use
 * only class name and classification, so two objects that differ only in display name are equal.
 */
using System;

namespace IssuesProvider.IrsModel
{
    public class IssueClass
    {
        private string _displayName;
        private string _className;
        private string _classification;

        public string DisplayName { get => _displayName; set => _displayName = value; }
        public string ClassName { get => _className; set => _className = value; }
        public string Classification { get => _classification; set => _classification = value; }

        public override int GetHashCode()
        {
            // A null part hashes as 0, and XOR combines the two hashes.
            return (ClassName?.GetHashCode() ?? 0) ^ (Classification?.GetHashCode() ?? 0);
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            var rhs = obj as IssueClass;
            if (rhs == null)
                return false;

            return rhs.Classification.Equals(Classification) 
                && rhs.ClassName.Equals(ClassName);
        }
    }
}
