/*
 * Observable collection that ignores inserts of items it already holds and clears by removing
 * items one at a time.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace POCO_Entities
{
    [System.Serializable]
    public class FixupCollection<T> : ObservableCollection<T>
    {
        protected override void ClearItems()
        {
            // Removing through a copy raises one Remove event per item, each listing that item in
            // OldItems, so subscribers can detach every cleared item; the base Clear would raise a
            // Reset with no items.
            new List<T>(this).ForEach(t => Remove(t));
        }

        protected override void InsertItem(int index, T item)
        {
            if (!Contains(item)) base.InsertItem(index, item);
        }
    }
}
