/*
 * Manages column-header sorting for a WPF ListView in GridView mode. ColumnClick is the main entry
 * point. It rewrites each header's Tag as a (column name, direction) tuple, switches arrow images
 * in the header template, and replaces the default view's sorting with either a SortDescription or
 * a registered comparer. A column sorts only when a ColumnDescr with a matching name has been
 * added to columnDescrList beforehand. The static helpers instead read headers tagged with
 * GridViewColumnTagData: they report which columns are sorted, hit-test the mouse against a tagged
 * column, and draw a sort arrow image with an optional sort-order number.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Documents;


namespace Utils.Controls
{
    public class GridViewHelper
    {
        /// <summary>
        /// The list whose GridView columns and items ColumnClick sorts; ColumnClick casts its View
        /// to GridView and uses the result without a null check, so the list must use a GridView.
        /// </summary>
        private readonly ListView listView;

        /// <summary>
        /// Base for per-column comparers assigned to ListCollectionView.CustomSort; subclasses
        /// implement Compare using propertyName and dir, which ColumnClick fills through Set just
        /// before installing the comparer.
        /// </summary>
        public abstract class GridViewHelper_CustomCompare : System.Collections.IComparer
        {
            protected string propertyName;
            protected ListSortDirection dir;
            public abstract int Compare(object x, object y);

            public void Set(string propertyName, ListSortDirection dir)
            {
                this.propertyName = propertyName;
                this.dir = dir;
            }
        }

    

        /// <summary>
        /// Registers a sortable column: name is matched exactly against the first item of a
        /// header's tuple Tag, and a null comparer means the column is sorted through a
        /// SortDescription on the property of that name.
        /// </summary>
        public class ColumnDescr
        {
            public string name;
            public GridViewHelper_CustomCompare comparer;
        }

        /// <summary>
        /// Must be filled by the caller before clicks arrive; a header whose name is absent here
        /// ignores clicks and never shows an arrow.
        /// </summary>
        public List<ColumnDescr> columnDescrList = new List<ColumnDescr>();

        /// <summary>
        /// Returns the first entry whose name equals the given one, so with duplicate names the
        /// later entries are never used.
        /// </summary>
        bool TryFindColumnDescr(string name, out ColumnDescr cds)
        {
            cds = columnDescrList.Find((ColumnDescr x) => x.name == name);
            return cds != null;
        }

        public GridViewHelper(ListView listView)
        {
            this.listView = listView;
        }

        /// <summary>
        /// Returns the first column in display order whose header Tag is GridViewColumnTagData with
        /// a non-null Direction, or null when none is sorted or gridView is null.
        /// </summary>
        public static GridViewColumnHeader GetCurrentSortingColumn(GridView gridView)
        {
            if (gridView != null)
            {
                foreach (var column in gridView.Columns)
                {
                    GridViewColumnHeader header = column.Header as GridViewColumnHeader;
                    if (header != null)
                    {
                        var data = header.Tag as GridViewColumnTagData;
                        if (data != null)
                        {
                            if (data.Direction != null)
                                return header;
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Collects every header with a set Direction and orders them by sortIndex ascending, so
        /// index 0 is the primary sort key; returns null for a null gridView and an empty list when
        /// nothing is sorted.
        /// </summary>
        public static List<GridViewColumnHeader> GetCurrentSortingColumns(GridView gridView)
        {
            if (gridView != null)
            {
                List<GridViewColumnHeader> hdrs = new List<GridViewColumnHeader>();
                foreach (var column in gridView.Columns)
                {
                    GridViewColumnHeader header = column.Header as GridViewColumnHeader;
                    if (header != null)
                    {
                        var data = header.Tag as GridViewColumnTagData;
                        if (data != null)
                        {
                            if (data.Direction != null)
                                hdrs.Add(header);
                        }
                    }
                }
                // The casts cannot fail here, because only headers whose Tag passed the
                // GridViewColumnTagData check were added.
                hdrs.Sort((GridViewColumnHeader a, GridViewColumnHeader b)=>((GridViewColumnTagData)a.Tag).sortIndex-((GridViewColumnTagData)b.Tag).sortIndex);
                return hdrs;
            }
            return null;
        }

        /// <summary>
        /// Only the first sorting column in display order is considered; when sortedByColumn is
        /// given, the result is true only if that column's Uid equals it.
        /// </summary>
        public static bool IsListSorted(GridView gridView, string sortedByColumn = null)
        {
            var header = GetCurrentSortingColumn(gridView);
            if (header == null)
                return false;
            if (sortedByColumn != null)
            {
                var data = header.Tag as GridViewColumnTagData;
                return (data != null) && (data.Uid == sortedByColumn);
            }
            return true;
        }

        /// <summary>
        /// Hit-tests the current mouse position against the column whose tag Uid is columnTagName,
        /// which is meaningful inside a click handler; any exception yields false.
        /// </summary>
        public static bool IsColumnClickedByTagName(ListView lv, string columnTagName)
        {
            try
            {
                if (lv.View is GridView)
                {
                    var gridView = lv.View as GridView;
                    Point p = System.Windows.Input.Mouse.GetPosition(lv);
                    var sv = Func.FindChild(lv, (DependencyObject x) => x is ScrollViewer) as ScrollViewer;
                    if (sv != null)
                    {
                        // Header positions are measured from the unscrolled left edge, so the
                        // scrolled-away width is added to put the pointer in the same coordinates.
                        if (sv.ComputedHorizontalScrollBarVisibility == System.Windows.Visibility.Visible)
                        {
                            p.X += sv.HorizontalOffset;
                        }
                    }

                    // x is the left edge of the current column, summed from the widths of earlier
                    // columns; e.g. with widths 100 and 80, the second column matches for 100 < X
                    // < 180, both bounds exclusive.
                    double x = 0;
                    foreach (GridViewColumn gridViewColumn in gridView.Columns)
                    {
                        var header = gridViewColumn.Header as GridViewColumnHeader;
                        if (header != null)
                        {
                            var tag = header.Tag as GridViewColumnTagData;
                            if (tag != null && (tag.Uid == columnTagName))
                            {
                                // Once the named column is reached the search stops either way, so
                                // a later column with the same Uid is never checked.
                                if (p.X > x && p.X < x + gridViewColumn.ActualWidth)
                                {
                                    return true;
                                }
                                else
                                    break;
                            }
                        }
                        x += gridViewColumn.ActualWidth;
                    }
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Builds the header sort glyph: a 9 by 5 chevron pointing up or down, plus, when num is 1
        /// or more, that number drawn to its right in 9-point Segoe UI; w and h return the image
        /// size.
        /// </summary>
        public static DrawingImage GetUpDownArrowWithSortColumnNumber(bool upDir, int num, out double w, out double h)
        {
            // Path markup needs '.' as the decimal separator, so sizes are formatted with the
            // invariant culture whatever the user's locale.
            Func<double, String> D2S = (double dval) => dval.ToString(System.Globalization.CultureInfo.InvariantCulture);
            DrawingGroup drawings;
            if (num < 1)
            {
                w = 9;
                h = 5;
                // The clip rectangle fixes the image bounds to exactly w by h.
                drawings = new DrawingGroup { ClipGeometry = Geometry.Parse("M0,0 V" + D2S(h) + " H" + D2S(w) + " V0 H0 Z") };
                drawings.Children.Add(new GeometryDrawing
                {
                    Geometry = Geometry.Parse(upDir ? "M0,4 L4,0 L8,4 H7.5 L4,0.5 L0.5,4 Z" : "M0,0 L4,4 L8,0 H7.5 L4,3.5 L0.5,0 Z"),
                    Brush = Func.ToSolidColorBrush(0xff404244)
                });
            }
            else
            {
                FormattedText txt = new FormattedText(num.ToString(), System.Globalization.CultureInfo.InvariantCulture, System.Windows.FlowDirection.LeftToRight, new Typeface("Segoe UI"), 9, System.Windows.Media.Brushes.Black);

                // The text starts at x = 9, right after the arrow, so the width grows by the text
                // width; e.g. a text 5 wide gives w = 14, and h is the larger of 5 and the text
                // height.
                w = 9 + txt.Width;
                h = Math.Max(5, txt.Height);
                drawings = new DrawingGroup { ClipGeometry = Geometry.Parse("M0,0 V" + D2S(h) + " H" + D2S(w) + " V0 H0 Z") };
                drawings.Children.Add(new GeometryDrawing { Geometry = Geometry.Parse(upDir ? "M0,4 L4,0 L8,4 H7.5 L4,0.5 L0.5,4 Z" : "M0,0 L4,4 L8,0 H7.5 L4,3.5 L0.5,0 Z"), Brush = Func.ToSolidColorBrush(0xff404244) });
                // The text geometry is placed at (9, -3), shifted up by 3 units relative to the
                // arrow's top edge.
                drawings.Children.Add(new GeometryDrawing { Geometry = txt.BuildGeometry(new Point(9, -3)), Brush = Func.ToSolidColorBrush(0xff404244) });
            }
            return new DrawingImage(drawings);
        }

        /// <summary>
        /// Handles a header click. A second click on the ascending column switches it to
        /// descending; any other click sorts ascending and clears the previous sort column. E.g.
        /// clicking A, A, A gives ascending, descending, ascending; clicking B next clears A's
        /// arrows and sorts B ascending. Padding and floating headers are ignored.
        /// </summary>
        public void ColumnClick(GridViewColumnHeader headerClicked)
        {
            if (headerClicked != null && headerClicked.Role == GridViewColumnHeaderRole.Normal)
            {
                //supports single lv
                GridViewColumnHeader prev = null;
                // Finds prev, the first header whose tuple Tag already carries a direction, i.e.
                // the current sort column.
                foreach (var column in (listView.View as GridView).Columns)
                {
                    var header = column.Header as GridViewColumnHeader;
                    if (header != null)
                    {
                        // Headers may start out tagged with a plain column name. On meeting one,
                        // every string tag is converted to a (name, null) tuple, so the rest of
                        // the method can rely on the tuple form.
                        if (header.Tag is String)
                        {
                            foreach (var column2 in (listView.View as GridView).Columns)
                            {
                                var header2 = column2.Header as GridViewColumnHeader;
                                if (header2 != null)
                                {
                                    var htag = header2.Tag as string;
                                    if (htag != null)
                                        header2.Tag = new Tuple<string, ListSortDirection?>(htag, null);
                                }
                            }
                        }

                        var data = header.Tag as Tuple<string, ListSortDirection?>;
                        if (data != null)
                        {
                            if (data.Item2 != null)
                            {
                                prev = header;
                                break;
                            }
                        }
                    }
                }

                // Writes the new direction into the header's tuple Tag and toggles the UpArrow and
                // DownArrow images of its template; null clears both. An arrow is shown only when
                // the column has a ColumnDescr, and the template must contain both named images.
                Action<System.Windows.Controls.GridViewColumnHeader, bool?> setAsSortColumn= (ghd, upVisible) => 
                {
                    var upArrow = ghd.Template.FindName("UpArrow", ghd) as Image;
                    var downArrow = ghd.Template.FindName("DownArrow", ghd) as Image;

                    var headerProps = ghd.Tag as Tuple<string, ListSortDirection?>;

                    if (upVisible == null)
                    {
                        ghd.Tag = new Tuple<string, ListSortDirection?>(headerProps.Item1, null);
                        upArrow.Visibility = System.Windows.Visibility.Hidden;
                        downArrow.Visibility = System.Windows.Visibility.Hidden;
                        return;
                    }

                    ColumnDescr descr;

                    if ((bool)upVisible)
                    {
                        ghd.Tag = new Tuple<string, ListSortDirection?>(headerProps.Item1, ListSortDirection.Ascending);
                        if (TryFindColumnDescr(headerProps.Item1, out descr))
                            upArrow.Visibility = System.Windows.Visibility.Visible;
                        downArrow.Visibility = System.Windows.Visibility.Hidden;
                    }
                    else
                    {
                        ghd.Tag = new Tuple<string, ListSortDirection?>(headerProps.Item1, ListSortDirection.Descending);
                        upArrow.Visibility = System.Windows.Visibility.Hidden;
                        if (TryFindColumnDescr(headerProps.Item1, out descr))
                            downArrow.Visibility = System.Windows.Visibility.Visible;
                    }
                };

                string ColumnText = "";
                var curColumn = headerClicked.Tag as Tuple<string, ListSortDirection?>;
                if (curColumn != null) ColumnText = curColumn.Item1;

                ColumnDescr cd;
                // A column without a registered descriptor leaves the current sort untouched. So
                // does a column whose Tag is not a tuple, since ColumnText then stays empty.
                if (!TryFindColumnDescr(ColumnText, out cd))
                    return;

                // The default is ascending. It flips only when the clicked header is the current
                // sort column and is ascending, so a descending column goes back to ascending.
                bool doAscending = true;
                if (prev != null)
                {
                    var htag = prev.Tag as Tuple<string, ListSortDirection?>;
                    if (htag != null)
                    {
                        if (prev == headerClicked)
                        {
                            if (htag.Item2 == ListSortDirection.Ascending)
                            {
                                doAscending = false;
                            }
                        }
                        else
                        {
                            // A different column was sorted before, so its direction and arrows
                            // are reset.
                            setAsSortColumn(prev, null);
                        }
                    }                   
                }


                setAsSortColumn(headerClicked, doAscending);

                // Both sorting mechanisms are cleared first, so a previous comparer or
                // SortDescription cannot stay combined with the new one.
                Action removeAnySorting = () => 
                {
                    listView.Items.SortDescriptions.Clear();
                    var dataView = CollectionViewSource.GetDefaultView(listView.ItemsSource) as ListCollectionView;

                    if ((dataView != null) && (dataView.CustomSort != null))
                        dataView.CustomSort = null;
                };

                removeAnySorting();

                System.ComponentModel.ListSortDirection newDir = doAscending ? ListSortDirection.Ascending : ListSortDirection.Descending;
  
                if (cd != null && cd.comparer != null)
                {
                    var dataView = CollectionViewSource.GetDefaultView(listView.ItemsSource) as ListCollectionView;
                    if (dataView != null)
                    {
                        // Set runs before the comparer is assigned, because assigning CustomSort
                        // re-sorts the view at once and Compare needs the property name and
                        // direction by then.
                        cd.comparer.Set(ColumnText, newDir);
                        dataView.CustomSort = cd.comparer;
                    }
                }
                else
                {
                    // Without a comparer, ColumnText is used as the property path on the item
                    // objects to sort by.
                    listView.Items.SortDescriptions.Add(new SortDescription(ColumnText, newDir));
                }

            }
        }

    }
}
