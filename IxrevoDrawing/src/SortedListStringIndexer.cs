/*
 * Presents a SortedList's keys as strings indexed by position, in the list's sorted key order.
 */
using System.Collections;

namespace Ixrevo.Drawing
{
    public class SortedListStringIndexer
    {
        private SortedList list;

        public SortedListStringIndexer(SortedList list) => this.list = list;

        /// <summary>
        /// The cast throws for non-string keys, and the index must be from zero to Count minus one.
        /// </summary>
        public string this[int index] => (string)this.list.GetKey(index);

        public int Count => this.list.Count;
    }
}
