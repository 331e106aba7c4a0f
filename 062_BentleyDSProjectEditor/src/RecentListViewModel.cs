/*
 * Keeps the recently opened documents as an observable list backed by a settings string
 * collection, which is reached through the delegate given at construction. Entries are loaded once
 * from that collection, appended as projects are opened, trimmed to a fixed size and written back
 * after each addition.
 */
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;

namespace Bentley.DSProjectEditor
{
    public class RecentListViewModel : PropertyObservable
    {
        const int MaxListSize = 7;

        public ProjectEditorViewModel ProjectEditorViewModel { get; set; }

        public delegate StringCollection GetStringCollection();

        /// <summary>
        /// Invoked again on every read and write, so it must return the same live settings
        /// collection each time, or Save would clear one collection and fill another.
        /// </summary>
        GetStringCollection _getList = null;

        public ObservableCollection<RecentListItem> Items { get; private set; }

        public RecentListViewModel(ProjectEditorViewModel parent, GetStringCollection getteer)
        {
            Items = new ObservableCollection<RecentListItem>();

            ProjectEditorViewModel = parent;

            _getList = getteer;

            foreach (string item in _getList())
            {
                Items.Add(RecentListItem.FromString(item, this));
            }

            // Subscribed after the initial load, so loading raises no notification; later adds and
            // removals refresh NotEmpty.
            Items.CollectionChanged += ((o, e) =>
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => NotEmpty)));
        }

        /// <summary>
        /// Skips a document whose id is already listed, without moving it. New entries go to the
        /// end, and the first entry is dropped once the list passes MaxListSize: with 7 items, an
        /// eighth makes 8 and index 0 is removed, leaving 7.
        /// </summary>
        public void AddProjectDocument(DmsApi.Storage.DmsDocument doc)
        {
            if (Items.FirstOrDefault(i => i.Odmaid == doc.OdmaId) == null)
            {
                Items.Add(new RecentListItem(this)
                {
                    Moniker = doc.Moniker,
                    Odmaid = doc.OdmaId,
                    Name = doc.Moniker.GetFileName() + doc.OdmaId.GetVersionSuffix()
                });

                if (Items.Count > MaxListSize)
                {
                    Items.RemoveAt(0);
                }
                Save();
            }
        }

        /// <summary>
        /// Rewrites the whole settings collection in list order, then saves all settings.
        /// </summary>
        private void Save()
        {
            _getList().Clear();

            foreach (var item in Items)
            {
                _getList().Add(item.ToString());
            }
            Properties.Settings.Default.Save();
        }

        public bool NotEmpty
        {
            get { return Items.Count > 0; }
        }
    }
}
