/*
 * Tree node view models for the Revit Server browser. Folder nodes load their children from the
 * provider on the first read of Children, and document nodes are leaves. Documents are always
 * selectable, while folders are selectable only when the BrowserVm does not restrict selection to
 * items. ContainsSelectable is computed recursively and cached, and TextColor shows black for
 * nodes that are or contain something selectable and gray otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.NodeViewModels;

namespace ProjectPlugin.RevitServer
{
    public abstract class BrowserNodeVm : BaseTreeNodeVm
    {
        protected BrowserVm _model;
        protected BrowserNodeVm(BrowserVm model, BaseTreeNodeVm parent, NamedObject pi)
            : base(parent, pi)
        {
            _model = model;
        }

        bool _isSelectable;
        public bool IsSelectable
        {
            get { return _isSelectable; }
            set
            {
                if (_isSelectable == value)
                    return;
                _isSelectable = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsSelectable));
                // TextColor depends on IsSelectable, so both are announced.
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => TextColor));
            }
        }

        /// <summary>
        /// Null until first computed, then cached. Nothing here clears it.
        /// </summary>
        bool? _containsSelectable;

        public bool ContainsSelectable
        {
            get
            {
                if (IsSelectable)
                    return true;
                if (!_containsSelectable.HasValue)
                {
                    // Any stops at the first child that returns true. Each folder child it visits
                    // loads its own children from the server, so a folder with only empty
                    // subfolders queries every subfolder in its subtree.
                    _containsSelectable = Children.Any(c => ((BrowserNodeVm)c).ContainsSelectable);
                }
                return _containsSelectable.Value;
            }
        }

        public System.Windows.Media.Brush TextColor
        {
            get
            {
                return IsSelectable || ContainsSelectable
                    ? System.Windows.Media.Brushes.Black
                    : System.Windows.Media.Brushes.Gray;
            }
        }
    }

    public class ItemNodeVm : BrowserNodeVm
    {
        RDocument Pitem { get { return Object as RDocument; } }
        public ItemNodeVm(BrowserVm model, BaseTreeNodeVm parent, RDocument pi)
            :base(model, parent, pi)
        {
            Image = "/PwdiProjectPresentation;component/Images/attachment.png";

            IsSelectable = true;
        }

        /// <summary>
        /// A null Children marks a leaf. ContainsSelectable never reads it for items, because they
        /// return early as selectable.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children => null;
    }

    public class FolderNodeVm : BrowserNodeVm
    {
        ObservableCollection<BaseTreeNodeVm> _children;
        RFolder Pfolder { get { return Object as RFolder; } }
        RevitServerProvider Provider {get;set;}
        public FolderNodeVm(BrowserVm model, BaseTreeNodeVm parent, RFolder pf, RevitServerProvider provider)
            :base(model, parent, pf)
        {
            Image = "/PwdiProjectPresentation;component/Images/folder.png";
            Provider = provider;
            // With OnlyItemsSelectable set, folders are not selectable and show black only if they
            // contain a document.
            IsSelectable = !model.OnlyItemsSelectable;
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // Loaded once per node: subfolders are added first, then documents. Later reads
                // return the same collection.
                if (null == _children)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    List<RFolder> folders;
                    List<RDocument> items;
                    // Lists the contents of this folder's path on the provider's active server.
                    Provider.GetFilesAndFolders(Provider.ActiveServer, Pfolder.Path, out folders, out items);
                    foreach (var d in folders)
                        _children.Add(new FolderNodeVm(_model, this, d, Provider));

                    foreach (var d in items)
                        _children.Add(new ItemNodeVm(_model, this, d));
                }
                return _children;
            }
        }
    }
}
