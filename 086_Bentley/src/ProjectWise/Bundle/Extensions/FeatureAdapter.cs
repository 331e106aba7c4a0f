/*
 * Wraps a FeatureViewModel that may be null so callers can read and set its check, repair and id
 * state without null checks. Getters return false or an empty string when no feature is held, and
 * setters do nothing when the feature is null or the matching option is disabled.
 */
using WixInstallBA;

namespace Bentley.ProjectWise.Bundle.Extensions
{
    public class FeatureAdapter
    {
        private readonly FeatureViewModel m_feature;

        public FeatureAdapter(FeatureViewModel feature)
        {
            m_feature = feature;
        }

        public bool IsSelectionEnabled => (null != m_feature) && (m_feature.IsSelectionEnabled);

        public bool IsChecked {
            get => (null != m_feature) && (m_feature.IsChecked);
            set
            {
                if ((null == m_feature) || (!IsSelectionEnabled))
                    { return;}
           
                // Checking is written through the tree state, SelectChildren for true and
                // DeselectChildren for false, not through IsChecked itself.
                if (value)
                     m_feature.IsCheckedInFeatureTree = FeatureTreeNodeState.SelectChildren; 
                else
                    m_feature.IsCheckedInFeatureTree = FeatureTreeNodeState.DeselectChildren; 
            }
        }

        public bool IsRepair {
            get => (null != m_feature) && (m_feature.IsRepair);
            set {
                if ((null != m_feature) && (m_feature.IsRepairEnabled))
                    m_feature.IsRepair = value;
            }
        }

        /// <summary>
        /// Both a missing feature and a null feature id give an empty string.
        /// </summary>
        public string Id => (null != m_feature) ? m_feature.Id ?? string.Empty : string.Empty;
    }
}
