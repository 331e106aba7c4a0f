/*
 * Groups the usage models of the given data shortcut view models into one master entry per
 * distinct OdmaId, keeping the first occurrence and attaching the reference information that
 * points at that master. Each entry is offered the whole input list and starts with a default
 * selection sized to its reference count, capped by the number of shortcuts available.
 */
namespace Bentley.DSProjectEditor
{
    using System.Collections.Generic;
    using System.Linq;

    using DmsApi;

    public class ConflictResolutionViewModel
    {
        public ConflictResolutionViewModel(List<DatashortcutViewModel> models)
        {
            Masters = new List<MasterDrawingViewItem>();
            Dictionary<string, MasterDrawingViewItem> mdvis = new Dictionary<string, MasterDrawingViewItem>();

            foreach (var datashortcutViewModel in models)
            {
                var refinfos = datashortcutViewModel.ReferencesToThisShortcut;

                foreach (var usm in datashortcutViewModel.UsageModels)
                {
                    // A master seen again through a later shortcut is skipped, so its RefInfos
                    // come only from the shortcut where it first appeared.
                    if (!mdvis.ContainsKey(usm.OdmaId))
                    {
                        var md = new MasterDrawingViewItem
                                     {
                                         Odmaid = usm.OdmaId,
                                         Name = DatashortcutExtenstions.GetFileName(usm.Moniker),
                                         Moniker = usm.Moniker,
                                         RefInfos = refinfos.Where(r => r.MasterOdmaid == usm.OdmaId).ToList(),
                                         AvailableDataShortcuts = models
                                     };

                        Masters.Add(md);
                        mdvis.Add(usm.OdmaId, md);
                        // Preselects shortcuts in list order, one per reference; with 3 references
                        // and 2 shortcuts only 2 are chosen, which leaves the counts unequal and
                        // the dialog's OK disabled.
                        for (int i = 0; i < md.RefInfos.Count && i < md.AvailableDataShortcuts.Count; i++)
                        {
                            md.SelectedDataShorts.Add(md.AvailableDataShortcuts[i]);
                        }
                    }
                }
            }
        }

        public List<MasterDrawingViewItem> Masters { get; set; }
    }
}
