// Stand-in for Telerik.Windows.Data (Telerik UI for WPF): groups and group descriptors.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Telerik.Windows.Data
{
    public interface IGroup
    {
        IGroup ParentGroup { get; }
    }

    public class QueryableCollectionViewGroup : IGroup
    {
        private ReadOnlyCollection<IGroup> subgroups = new ReadOnlyCollection<IGroup>(new List<IGroup>());

        internal QueryableCollectionViewGroup(object key, IList items, IGroup parent)
        {
            Key = key;
            Items = items;
            ParentGroup = parent;
            AggregateResults = new ReadOnlyCollection<AggregateResult>(new AggregateResult[0]);
        }

        public object Key { get; private set; }
        public IGroup ParentGroup { get; private set; }
        public IList Items { get; private set; }
        public int ItemCount { get { return Items.Count; } }
        public bool HasSubgroups { get { return subgroups.Count > 0; } }
        public ReadOnlyCollection<IGroup> Subgroups { get { return subgroups; } }
        public ReadOnlyCollection<AggregateResult> AggregateResults { get; private set; }

        internal void SetSubgroups(IEnumerable<QueryableCollectionViewGroup> groups)
        {
            subgroups = new ReadOnlyCollection<IGroup>(groups.Cast<IGroup>().ToList());
        }
    }

    /// <summary>
    /// A group's aggregate value. Aggregates come from the aggregate functions of the grid's columns;
    /// this grid's columns have none, so a group's AggregateResults is always empty.
    /// </summary>
    public class AggregateResult
    {
        private AggregateResult()
        {
        }

        public object FormattedValue { get; private set; }
    }

    /// <summary>Tells the key an item is grouped under.</summary>
    public abstract class GroupDescriptorBase
    {
        public abstract object GetKey(object item);
    }
}
