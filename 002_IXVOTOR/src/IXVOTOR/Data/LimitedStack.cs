namespace IXVOTOR.Data
{
    using System.Collections.Generic;

    /// <summary>
    /// A stack that holds at most capacity entries. Pushing onto a full stack drops the oldest
    /// entry, so the newest capacity entries are kept.
    /// </summary>
    public class LimitedStack<T>
    {
        private readonly int capacity;
        private readonly LinkedList<T> items = new LinkedList<T>();

        public LimitedStack(int capacity)
        {
            this.capacity = capacity;
        }

        public void Push(T item)
        {
            this.items.AddLast(item);
            if (this.items.Count > this.capacity)
            {
                this.items.RemoveFirst();
            }
        }

        /// <summary>
        /// Removes and returns the newest entry.
        /// </summary>
        public T Pull()
        {
            T item = this.items.Last.Value;
            this.items.RemoveLast();
            return item;
        }

        public bool Empty()
        {
            return this.items.Count == 0;
        }
    }
}
