/*
 * Keeps a most-recent-first list of opened projects and persists it to application settings as one
 * string per entry. RecentListViewModel loads its entries from a StringCollection returned by a
 * delegate. Every change to Items is written back through Save, either at once via
 * CollectionChanged or once at the end of a batch guarded by startChange. Each RecentListItem
 * serializes to Odmaid;Moniker;Name and reopens its project through the shared
 * ProjectBrowserViewModel.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.ProjectStorage;

namespace PwdiProjectPresentation.ProjectPresentation
{
    public class RecentListItem : PropertyObservable
    {
        ProjectBrowserViewModel ProjectBrowserViewModel { get; set; }
        /// <summary>
        /// Separator used by ToString and FromString; a ';' inside a field would split it into
        /// extra tokens.
        /// </summary>
        const char Delimiter = ';';

        public RecentListItem(RecentListViewModel list) 
        { 
            OpenRecentProjectCmd = new RelayCommand(OpenRecentProjectCmdCanExecute, OpenRecentProjectCmdExecute);
            ProjectBrowserViewModel = list.ProjectBrowserViewModel;
        }

        public String Name { get; internal set; }

        public String Odmaid { get; internal set; }

        public String Moniker { get; internal set; }

        /// <summary>
        /// Both flags come from the same IsOdmaid test, so exactly one of them is true.
        /// </summary>
        public bool IsProjectWise => Odmaid.IsOdmaid();

        public bool IsProjectShare => !Odmaid.IsOdmaid();

        public override string ToString()
        {
            return Odmaid + Delimiter + Moniker + Delimiter + Name;
        }

        public static RecentListItem FromString(string item, RecentListViewModel list)
        {
            var tokens = item.Split(Delimiter);
            // Needs at least two tokens. When the name is missing, it falls back to the file name
            // of the moniker, so "ID;folder\plan.dgn" gets the name "plan.dgn".
            return new RecentListItem(list) { Odmaid = tokens[0], Moniker = tokens[1], Name = tokens.Length > 2 ? tokens[2] : System.IO.Path.GetFileName(tokens[1]) };
        }

        public RelayCommand OpenRecentProjectCmd { get; set; }

        public void OpenRecentProjectCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                // Choosing the project that is already open does nothing, so the project is not
                // reopened and no change is raised.
                if (ProjectBrowserViewModel.ProjectDocument != null && ProjectBrowserViewModel.ProjectDocument.Odmaid == Odmaid)
                {
                    return;
                }

                ProjectBrowserViewModel.OpenProject(Odmaid);
                ProjectBrowserViewModel.RaiseProjectChanged();
            }
        }

        public bool OpenRecentProjectCmdCanExecute(object parameter)
        {
            return true;
        }
    }

    public class RecentListViewModel : PropertyObservable
    {
        /// <summary>
        /// Must return the same live settings collection on every call, because Save clears it
        /// through one call and adds to it through later calls.
        /// </summary>
        public delegate StringCollection GetStringCollection();

        /// <summary>
        /// True while a batch edit runs, so ItemsChanged skips its per-change Save and the batch
        /// saves once in its finally block.
        /// </summary>
        bool startChange = false;
        public int MaxListSize
        {
            get
            {
                return _maxListSize;
            }
            set
            {
                _maxListSize = value;
                startChange = true;
                try
                {
                    // Trims from the end, which drops the oldest entries, and saves even when
                    // nothing was removed.
                    while (Items.Count > _maxListSize)
                    {
                        Items.RemoveAt(Items.Count - 1);
                    }
                }
                catch { }
                finally
                {
                    startChange = false;
                    Save();
                }
            }
        }
        readonly GetStringCollection _getList;
        public ProjectBrowserViewModel ProjectBrowserViewModel { get; set; }

        int _maxListSize = 10;

        public RecentListViewModel(ProjectBrowserViewModel parent, GetStringCollection getteer)
        {
            Items = new ObservableCollection<RecentListItem>();
            this.ProjectBrowserViewModel = parent;
            _getList = getteer;
            foreach (string str in _getList())
            {
                Items.Add(RecentListItem.FromString(str, this));
            }

            // Subscribed only after loading, so filling the list from settings does not write it
            // straight back.
            Items.CollectionChanged += ItemsChanged;

            MaxListSize = Properties.Settings.Default.MaxListSize;

            // Stored sizes below 10 become 10, and sizes above 15 also become 10; each assignment
            // trims the list and saves.
            if (MaxListSize < 10)
            {
                MaxListSize = 10;
            }
            else if (MaxListSize > 15)
            {
                MaxListSize = 10;
            }
        }

        public ObservableCollection<RecentListItem> Items { get; private set; }

        public void AddProjectDocument(IProjectDocument doc)
        {
            if (MaxListSize == 0)
            {
                return;
            }

            // Entries are matched by document ID, so reopening a known project moves it instead of
            // adding a duplicate.
            var item = Items.FirstOrDefault(i => i.Odmaid == doc.ID);

            if (item == null)
            {
                startChange = true;
                try
                {
                    // ProjectWise documents are named by file name plus version suffix, and other
                    // documents by the full moniker. At most one item is dropped, because the list
                    // grew by only one.
                    Items.Insert(0, new RecentListItem(this) { Moniker = doc.Moniker, Odmaid = doc.ID, Name = doc.ID.IsOdmaid() ? DmsExtenstions.GetFileName(doc.Moniker) + DmsExtenstions.GetVersionSuffix(doc.ID) : doc.Moniker });

                    if (Items.Count > MaxListSize)
                    {
                        Items.RemoveAt(Items.Count - 1);
                    }
                }
                catch { }
                finally
                {
                    startChange = false;
                    Save();
                }
            }
            else
            {
                var idx = Items.IndexOf(item);
                // Move raises CollectionChanged outside any batch, so ItemsChanged saves the new
                // order.
                if (idx != 0)
                {
                    //move existing item to the top of the list
                    Items.Move(idx, 0);
                }
            }
        }

        public void RemoveProjectItem(RecentListItem item)
        {
            // The removal is saved through ItemsChanged.
            if (item != null)
                Items.Remove(item);
        }

        void Save()
        {
            // Rewrites the whole collection in list order, then commits all settings to storage.
            _getList().Clear();
            foreach (var l in Items)
            {
                _getList().Add(l.ToString());
            }

            Properties.Settings.Default.Save();
        }

        /// <summary>
        /// Refreshed by hand from ItemsChanged when the count crosses between zero and one.
        /// </summary>
        public bool NotEmpty { get { return Items.Count > 0; } }

        void ItemsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (!startChange)
            {
                Save();
            }

            // Normally, the view should automatically
            //  update the NotEmpty property, but that is not happening, don't know why,
            //  so this code checks if some action has changed the NotEmpty state and then
            //  manually update the view.
            if (
                    (e.Action == NotifyCollectionChangedAction.Add && Items.Count == 1)
                    || (e.Action == NotifyCollectionChangedAction.Remove && Items.Count == 0)
               )
            {
                // Notify the NotEmpty property has been changed.
                OnPropertyChanged(name: PropertySupport.ExtractPropertyName(() => NotEmpty));
            }
        }
    }
}
