using System;
using System.Collections.Generic;

namespace ElnoRio
{
    /// <summary>
    /// A list whose Remove takes out the first item that matches and returns it, or null.
    /// </summary>
    internal class Cache<T> : List<T> where T : class
    {
        public T Remove(Predicate<T> match)
        {
            int index = FindIndex(match);
            if (index < 0) return null;
            T item = this[index];
            RemoveAt(index);
            return item;
        }
    }
}
