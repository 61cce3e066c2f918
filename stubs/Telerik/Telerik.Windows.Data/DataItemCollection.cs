// Stand-in for Telerik.Windows.Data (Telerik UI for WPF): the paged, grouped item view behind a RadGridView.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;

namespace Telerik.Windows.Data
{
    /// <summary>
    /// The items a grid shows: its source (or the items added to it), cut into pages of PageSize
    /// (0 = one page) and, while GroupDescriptors hold any, grouped by the keys they give.
    /// </summary>
    public class DataItemCollection : IList, INotifyCollectionChanged, INotifyPropertyChanged
    {
        private IEnumerable source;
        private readonly ArrayList ownItems = new ArrayList();
        private List<object> page = new List<object>();
        private int pageSize;
        private int pageIndex;

        public DataItemCollection()
        {
            GroupDescriptors = new ObservableCollection<GroupDescriptorBase>();
            GroupDescriptors.CollectionChanged += (s, e) => Refresh();
        }

        public event NotifyCollectionChangedEventHandler CollectionChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        public ObservableCollection<GroupDescriptorBase> GroupDescriptors { get; private set; }

        private IEnumerable SourceCollection
        {
            get { return source ?? ownItems; }
        }

        public void SetSource(IEnumerable newSource)
        {
            INotifyCollectionChanged old = source as INotifyCollectionChanged;
            if (old != null) old.CollectionChanged -= SourceChanged;
            source = newSource;
            INotifyCollectionChanged now = source as INotifyCollectionChanged;
            if (now != null) now.CollectionChanged += SourceChanged;
            pageIndex = 0;
            Refresh();
        }

        private void SourceChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            Refresh();
        }

        private List<object> All()
        {
            return SourceCollection.Cast<object>().ToList();
        }

        public int PageSize
        {
            get { return pageSize; }
            set
            {
                pageSize = Math.Max(0, value);
                if (pageIndex >= PageCount) pageIndex = Math.Max(0, PageCount - 1);
                Refresh();
            }
        }

        public int PageIndex
        {
            get { return pageIndex; }
        }

        public int TotalItemCount
        {
            get { return All().Count; }
        }

        public int PageCount
        {
            get
            {
                int total = TotalItemCount;
                if (pageSize <= 0) return total > 0 ? 1 : 0;
                return (total + pageSize - 1) / pageSize;
            }
        }

        public bool MoveToPage(int index)
        {
            if (index < 0 || (index >= PageCount && index != 0)) return false;
            pageIndex = index;
            Refresh();
            return true;
        }

        /// <summary>Top-level groups of the current page, or null while nothing is grouped.</summary>
        public ReadOnlyCollection<object> Groups { get; private set; }

        public void Refresh()
        {
            List<object> all = All();
            page = pageSize > 0 ? all.Skip(pageIndex * pageSize).Take(pageSize).ToList() : all;
            Groups = GroupDescriptors.Count > 0 ? new ReadOnlyCollection<object>(BuildGroups(page, 0, null).Cast<object>().ToList()) : null;
            if (CollectionChanged != null) CollectionChanged(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs("Count"));
                PropertyChanged(this, new PropertyChangedEventArgs("Item[]"));
                PropertyChanged(this, new PropertyChangedEventArgs("PageCount"));
            }
        }

        private List<QueryableCollectionViewGroup> BuildGroups(IEnumerable<object> items, int level, QueryableCollectionViewGroup parent)
        {
            GroupDescriptorBase descriptor = GroupDescriptors[level];
            var groups = items.GroupBy(i => descriptor != null ? descriptor.GetKey(i) : null).ToList();
            var result = new List<QueryableCollectionViewGroup>();
            foreach (var g in groups.OrderBy(g => g.Key))
            {
                var group = new QueryableCollectionViewGroup(g.Key, g.ToList(), parent);
                if (level + 1 < GroupDescriptors.Count)
                {
                    group.SetSubgroups(BuildGroups(g, level + 1, group));
                }
                result.Add(group);
            }
            return result;
        }

        public object this[int index]
        {
            get { return page[index]; }
            set { throw new NotSupportedException(); }
        }

        public int Count
        {
            get { return page.Count; }
        }

        public int Add(object value)
        {
            IList list = SourceCollection as IList;
            int index = list.Add(value);
            if (!(list is INotifyCollectionChanged)) Refresh();
            return index;
        }

        public void Clear()
        {
            IList list = SourceCollection as IList;
            list.Clear();
            if (!(list is INotifyCollectionChanged)) Refresh();
        }

        public bool Contains(object value)
        {
            return page.Contains(value);
        }

        public int IndexOf(object value)
        {
            return page.IndexOf(value);
        }

        public void Insert(int index, object value)
        {
            IList list = SourceCollection as IList;
            list.Insert(pageIndex * pageSize + index, value);
            if (!(list is INotifyCollectionChanged)) Refresh();
        }

        public void Remove(object value)
        {
            IList list = SourceCollection as IList;
            list.Remove(value);
            if (!(list is INotifyCollectionChanged)) Refresh();
        }

        public void RemoveAt(int index)
        {
            Remove(page[index]);
        }

        public bool IsFixedSize
        {
            get { return !(SourceCollection is IList) || ((IList)SourceCollection).IsFixedSize; }
        }

        public bool IsReadOnly
        {
            get { return !(SourceCollection is IList) || ((IList)SourceCollection).IsReadOnly; }
        }

        public bool IsSynchronized
        {
            get { return false; }
        }

        public object SyncRoot
        {
            get { return this; }
        }

        public void CopyTo(Array array, int index)
        {
            ((ICollection)page).CopyTo(array, index);
        }

        public IEnumerator GetEnumerator()
        {
            return page.GetEnumerator();
        }
    }
}
