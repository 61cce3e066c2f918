// Stand-in for Telerik.Windows.Data (Telerik UI for WPF): groups and group descriptors.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace Telerik.Windows.Data
{
    public interface IGroup
    {
        object Key { get; }
        IGroup ParentGroup { get; }
        bool HasSubgroups { get; }
        ReadOnlyCollection<IGroup> Subgroups { get; }
        IList Items { get; }
        int ItemCount { get; }
    }

    public class QueryableCollectionViewGroup : IGroup
    {
        private ReadOnlyCollection<IGroup> subgroups = new ReadOnlyCollection<IGroup>(new List<IGroup>());

        public QueryableCollectionViewGroup(object key, IList items, IGroup parent)
        {
            Key = key;
            Items = items;
            ParentGroup = parent;
            AggregateResults = new AggregateResultCollection();
        }

        public object Key { get; private set; }
        public IGroup ParentGroup { get; private set; }
        public IList Items { get; private set; }
        public int ItemCount { get { return Items.Count; } }
        public bool HasSubgroups { get { return subgroups.Count > 0; } }
        public ReadOnlyCollection<IGroup> Subgroups { get { return subgroups; } }
        public AggregateResultCollection AggregateResults { get; private set; }

        internal void SetSubgroups(IEnumerable<QueryableCollectionViewGroup> groups)
        {
            subgroups = new ReadOnlyCollection<IGroup>(groups.Cast<IGroup>().ToList());
        }
    }

    public class AggregateResult
    {
        public AggregateResult(object value, string caption, string formatString)
        {
            Value = value;
            Caption = caption;
            FormatString = formatString;
        }

        public object Value { get; private set; }
        public string Caption { get; private set; }
        public string FormatString { get; private set; }

        public object FormattedValue
        {
            get { return string.IsNullOrEmpty(FormatString) ? Value : string.Format(FormatString, Value); }
        }
    }

    public class AggregateResultCollection : Collection<AggregateResult>
    {
    }

    public abstract class GroupDescriptorBase
    {
        public ListSortDirection? SortDirection { get; set; }
        public abstract object GetKey(object item);
    }

    /// <summary>Groups items by the value of a (dotted) property path.</summary>
    public class GroupDescriptor : GroupDescriptorBase
    {
        public string Member { get; set; }

        public override object GetKey(object item)
        {
            object value = item;
            if (string.IsNullOrEmpty(Member)) return value;
            foreach (string part in Member.Split('.'))
            {
                if (value == null) return null;
                PropertyInfo property = value.GetType().GetProperty(part);
                value = property != null ? property.GetValue(value, null) : null;
            }
            return value;
        }
    }

    public class GroupDescriptorCollection : ObservableCollection<GroupDescriptorBase>
    {
    }
}
