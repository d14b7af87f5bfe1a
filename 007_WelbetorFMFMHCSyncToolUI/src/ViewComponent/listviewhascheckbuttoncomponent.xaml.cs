/*
 * A list view whose column headers sort the bound items and show an arrow on the header clicked
 * last. Clicking a header sorts the default collection view by the property name held in that
 * header's Tag, and a second click on the same header reverses the direction. Two fields remember
 * the last header and its direction. They are reset when the DataContext changes, so a new list
 * starts without a stale arrow.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.ComponentModel;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    public partial class ListViewHasCheckButtonComponent : UserControl
    {
        public ListViewHasCheckButtonComponent()
        {
            InitializeComponent();
            m_lastHeaderChecked = null;
            m_lastDirection = ListSortDirection.Ascending;
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Keeps the inner ListView as tall as the control, and the NaN check stops an
            // undefined height from being copied.
            if (!Double.IsNaN(this.ActualHeight))
            {
                ListView.Height = this.ActualHeight;
            }
        }

        GridViewColumnHeader m_lastHeaderChecked;
        ListSortDirection m_lastDirection;

        private void UserControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Removes the old header's arrow, so that no arrow claims a sort that the new data
            // does not have.
            if (m_lastHeaderChecked != null)
            {
                m_lastHeaderChecked.Column.HeaderTemplate = null;
            }
            m_lastHeaderChecked = null;
            m_lastDirection = ListSortDirection.Ascending;
        }

       

        private void GridViewColumnHeader_Click(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader headerClicked =
            sender as GridViewColumnHeader;
            // The Padding header is the filler past the last column and has no column to sort by.
            if (headerClicked != null && headerClicked.Role != GridViewColumnHeaderRole.Padding)
            {
                ListSortDirection direction;
                // Example: the first click on a "Name" header sorts ascending and a second click
                // sorts descending; a click on "Date" after that starts again at ascending.
                if (headerClicked != m_lastHeaderChecked)
                {
                    direction = ListSortDirection.Ascending;
                }
                else
                {
                    if (m_lastDirection == ListSortDirection.Ascending)
                    {
                        direction = ListSortDirection.Descending;
                    }
                    else
                    {
                        direction = ListSortDirection.Ascending;
                    }
                }

                // The Tag must hold the item property's name, because the SortDescription resolves
                // that name on each item.
                string header = headerClicked.Tag as string;
                SortListView(header, direction);

                if (direction == ListSortDirection.Ascending)
                {
                    headerClicked.Column.HeaderTemplate =
                    this.Resources[
                    "HeaderTemplateArrowUp"]
                    as DataTemplate;
                }
                else
                {
                    headerClicked.Column.HeaderTemplate =
                    this.Resources[
                    "HeaderTemplateArrowDown"]
                    as DataTemplate;
                }

                // The previous arrow is removed only when a different header was clicked, because
                // the clicked header has just received its new arrow.
                if (m_lastHeaderChecked != null &&
                                        m_lastHeaderChecked != headerClicked)
                {
                    m_lastHeaderChecked.Column.HeaderTemplate = null;
                }

                m_lastHeaderChecked = headerClicked;
                m_lastDirection = direction;
            }
        }

        private void SortListView(
            string sortBy, ListSortDirection direction)
        {
            // Every control bound to the same ItemsSource shares this default view, so they all
            // see the sort.
            ICollectionView dataView =
            CollectionViewSource.GetDefaultView(ListView.ItemsSource);

            // Clearing first keeps a single sort key, so the items are ordered by the last clicked
            // column alone.
            dataView.SortDescriptions.Clear();
            SortDescription sd =
            new SortDescription(sortBy, direction);
            dataView.SortDescriptions.Add(sd);
            dataView.Refresh();
        }
    }    
}
