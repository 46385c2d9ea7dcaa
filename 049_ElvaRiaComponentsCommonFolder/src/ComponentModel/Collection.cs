using System;
using System.Collections;
using System.Collections.Generic;

namespace ElvaRia.ComponentModel
{
    public class CollectionEventArgs<T> : EventArgs
    {
        public CollectionEventArgs(T value)
        {
            Value = value;
        }

        public T Value { get; private set; }
    }

    /// <summary>
    /// A list that tells of each item put in (Inserted) or taken out (Removed), and raises Clearing,
    /// with the collection as sender, before Clear empties it.
    /// </summary>
    public class Collection<T> : IList<T>
    {
        readonly List<T> _items = new List<T>();

        public event EventHandler<CollectionEventArgs<T>> Inserted;
        public event EventHandler<CollectionEventArgs<T>> Removed;
        public event EventHandler Clearing;

        public T this[int index]
        {
            get { return _items[index]; }
            set
            {
                T old = _items[index];
                _items[index] = value;
                OnRemoved(old);
                OnInserted(value);
            }
        }

        public int Count { get { return _items.Count; } }

        public bool IsReadOnly { get { return false; } }

        public void Add(T item)
        {
            Insert(_items.Count, item);
        }

        public void Insert(int index, T item)
        {
            _items.Insert(index, item);
            OnInserted(item);
        }

        public bool Remove(T item)
        {
            int index = _items.IndexOf(item);
            if (index < 0)
                return false;
            RemoveAt(index);
            return true;
        }

        public void RemoveAt(int index)
        {
            T item = _items[index];
            _items.RemoveAt(index);
            OnRemoved(item);
        }

        public void Clear()
        {
            EventHandler handler = Clearing;
            if (handler != null)
                handler(this, EventArgs.Empty);
            _items.Clear();
        }

        public bool Contains(T item) { return _items.Contains(item); }

        public int IndexOf(T item) { return _items.IndexOf(item); }

        public void CopyTo(T[] array, int arrayIndex) { _items.CopyTo(array, arrayIndex); }

        public IEnumerator<T> GetEnumerator() { return _items.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return _items.GetEnumerator(); }

        protected virtual void OnInserted(T item)
        {
            EventHandler<CollectionEventArgs<T>> handler = Inserted;
            if (handler != null)
                handler(this, new CollectionEventArgs<T>(item));
        }

        protected virtual void OnRemoved(T item)
        {
            EventHandler<CollectionEventArgs<T>> handler = Removed;
            if (handler != null)
                handler(this, new CollectionEventArgs<T>(item));
        }
    }
}
