// Stand-in for Telerik.Windows.Data (Telerik UI for WPF): groups and group descriptors.
using System.Collections;
using System.Collections.ObjectModel;

namespace Telerik.Windows.Data
{
    public interface IGroup
    {
        IGroup ParentGroup { get; }
    }

    /// <summary>A group of a grid's items. Nothing is grouped (see DataItemCollection.Groups), so none is made.</summary>
    public class QueryableCollectionViewGroup : IGroup
    {
        private QueryableCollectionViewGroup()
        {
        }

        public object Key { get; private set; }
        public IGroup ParentGroup { get; private set; }
        public IList Items { get; private set; }
        public int ItemCount { get { return Items.Count; } }
        public bool HasSubgroups { get; private set; }
        public ReadOnlyCollection<IGroup> Subgroups { get; private set; }
        public ReadOnlyCollection<AggregateResult> AggregateResults { get; private set; }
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

    /// <summary>A grid's group descriptor; no kind of it exists, so GroupDescriptors stays empty.</summary>
    public abstract class GroupDescriptorBase
    {
    }
}
