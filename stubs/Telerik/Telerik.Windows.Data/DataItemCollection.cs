// Stand-in for Telerik.Windows.Data (Telerik UI for WPF): the paged item view behind a RadGridView.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;

namespace Telerik.Windows.Data
{
    /// <summary>
    /// The items a grid shows: its source, cut into pages of PageSize (0 = one page).
    /// </summary>
    public class DataItemCollection : IList, INotifyCollectionChanged
    {
        private IEnumerable source;
        private List<object> page = new List<object>();
        private int pageSize;
        private int pageIndex;

        public DataItemCollection()
        {
            GroupDescriptors = new ObservableCollection<GroupDescriptorBase>();
        }

        public event NotifyCollectionChangedEventHandler CollectionChanged;

        public ObservableCollection<GroupDescriptorBase> GroupDescriptors { get; private set; }

        private IEnumerable SourceCollection
        {
            get { return source ?? new object[0]; }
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

        /// <summary>Always null: the grid has no group panel, so nothing is grouped.</summary>
        public ReadOnlyCollection<object> Groups { get; }

        public void Refresh()
        {
            List<object> all = All();
            page = pageSize > 0 ? all.Skip(pageIndex * pageSize).Take(pageSize).ToList() : all;
            if (CollectionChanged != null) CollectionChanged(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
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
            throw new NotSupportedException();
        }

        public void Clear()
        {
            throw new NotSupportedException();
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
            throw new NotSupportedException();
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
