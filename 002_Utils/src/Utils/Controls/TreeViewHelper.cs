/*
 * Adds TreeView extension methods that select, unselect and find the TreeViewItem container for
 * either a container or a bound data object. SelectItem relies on TryGetTreeViewItemByData and
 * waits for Loaded when the tree has not yet created its containers.
 */
using System;
using System.Windows;
using System.Windows.Controls;


namespace Utils.Controls
{
    public static class TreeViewHelper
    {
        /// <summary>
        /// When no container matches and the tree is not loaded yet, the call is retried once on
        /// Loaded. By then IsLoaded is true, so a second miss is dropped instead of waiting again.
        /// A miss on a loaded tree does nothing.
        /// </summary>
        public static void SelectItem(this TreeView treeView, object item, bool select=true)
        {
            var tvitem = item as TreeViewItem;
            if (tvitem != null)
            {
                tvitem.IsSelected = select;
                return;
            }

            TreeViewItem tv = treeView.TryGetTreeViewItemByData(item);
            if (tv != null)
                tv.IsSelected = select;
            else    
                if (!treeView.IsLoaded)
                {
                    RoutedEventHandler onLoaded = null;
                    onLoaded = (sender, e) =>
                    {
                        // The handler unsubscribes itself before retrying, so the retry runs only
                        // once.
                        treeView.Loaded -= onLoaded;
                        treeView.SelectItem(item, select);
                    };
                    treeView.Loaded += onLoaded;
                }            
        }

        /// <summary>
        /// SelectedItem may be the container itself or a bound data item; for a data item only the
        /// root ItemContainerGenerator is searched, which covers top-level items.
        /// </summary>
        public static void UnselectItem(this TreeView treeView)
        {
            if ((treeView == null) || (treeView.SelectedItem == null))
                return;

            TreeViewItem tvitem = treeView.SelectedItem as TreeViewItem;
            if (tvitem != null)
            {
                tvitem.IsSelected = false;
                return;
            }

            tvitem = treeView.ItemContainerGenerator.ContainerFromItem(treeView.SelectedItem) as TreeViewItem;
            if (tvitem != null)
                tvitem.IsSelected = false;
        }

        /// <summary>
        /// Depth-first search that matches by reference, either on a container's DataContext or on
        /// the container itself. Only containers that have already been generated are visited, so
        /// items without a container are not searched, and null is returned when nothing matches.
        /// </summary>
        public static TreeViewItem TryGetTreeViewItemByData(this TreeView treeView, object data)
        {
            System.Func<ItemContainerGenerator, object, TreeViewItem> TVI = (cgen, obj) =>
            {
                TreeViewItem result = obj as TreeViewItem;
                if (result != null)
                    return result;

                return cgen.ContainerFromItem(obj) as TreeViewItem;
            };
            System.Func<TreeViewItem, TreeViewItem> Recurse = null;

            Recurse = (tvi) =>
            {
                if ((tvi.DataContext == data) || (tvi == data))
                    return tvi;
                foreach (var citem in tvi.Items)
                {
                    TreeViewItem childTVI = TVI(tvi.ItemContainerGenerator, citem);
                    if (childTVI != null)
                    {
                        TreeViewItem result = Recurse(childTVI);
                        if (result != null)
                            return result;
                    }
                }

                return null;
            };

            foreach (var item in treeView.Items)
            {
                TreeViewItem tvi = TVI(treeView.ItemContainerGenerator, item);
                if (tvi != null)
                {
                    TreeViewItem result = Recurse(tvi);
                    if (result != null)
                        return result;
                }
            }

            return null;
        }
    }
}
