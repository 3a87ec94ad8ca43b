using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Base collection class.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class Collection<T, TCollection> where TCollection : Collection<T, TCollection>
    {
        /// <summary>
        /// Values are kept in insertion order. Add and AddMany skip duplicates, so each value
        /// appears at most once. The list object itself is replaced in the Value setter and
        /// RemoveAll, so code must reach it through this field each time, never through a saved
        /// reference.
        /// </summary>
        private List<T> _Values = new List<T>();
        /// <summary>
        /// One lock object guards every read and write of the list. The Success hooks run inside it
        /// and the NoLock hooks run after it is released.
        /// </summary>
        private Object _ValuesLock = new Object();

        /// <summary>
        /// Gets the count of items in the collection.
        /// </summary>
        public int Count
        {
            get
            {
                // This read takes no lock, so a concurrent add or remove can make it stale by the
                // time the caller uses it.
                return _Values.Count;
            }
        }

        /// <summary>
        /// Gets or sets the collection values.
        /// </summary>
        public T[] Values
        {
            get
            {
                lock (_ValuesLock)
                {
                    // This returns a snapshot array, so later changes to the collection do not
                    // affect it and it is safe to iterate without holding the lock.
                    return ArrayFromList(_Values);
                }
            }
            set
            {
                lock (_ValuesLock)
                {
                    // The setter clears the list without calling the remove hooks, and AddRange
                    // adds without the duplicate check or the add hooks. A null value leaves the
                    // collection empty.
                    _Values.Clear();
                    if (value != null)
                    {
                        _Values.AddRange(value);
                    }
                }
            }
        }

        /// <summary>
        /// Performs a callback against each value in the collection. The callback receives the value and an incrementing index.
        /// </summary>
        /// <param name="callback">The callback to execute.</param>
        public void ForEach(Action2<T, int> callback)
        {
            var index = 0;
            // This iterates a snapshot taken once, so the callback may add or remove values
            // without upsetting the loop. Values added during the loop are not visited.
            foreach (var value in Values)
            {
                callback(value, index++);
            }
        }

        /// <summary>
        /// Replaces the items in the collection with the items in the given list.
        /// </summary>
        /// <param name="values">The collection of values to replace.</param>
        public void Replace(T[] values)
        {
            lock (_ValuesLock)
            {
                // Replace behaves like the Values setter: it fires no hooks and does not remove
                // duplicates from the input.
                _Values.Clear();
                if (values != null)
                {
                    _Values.AddRange(values);
                }
            }
        }

        /// <summary>
        /// Gets or sets the first value in the collection.
        /// </summary>
        public T Value
        {
            get
            {
                lock (_ValuesLock)
                {
                    if (_Values.Count > 0)
                    {
                        return _Values[0];
                    }
                    else
                    {
                        // An empty collection gives default(T), which for value types cannot be
                        // told apart from a stored default value.
                        return default(T);
                    }
                }
            }
            set
            {
                lock (_ValuesLock)
                {
                    // This swaps in a fresh list instead of clearing the old one, and fires no
                    // remove or add hooks. A null value leaves the collection empty.
                    _Values = new List<T>();
                    if (value != null)
                    {
                        _Values.Add(value);
                    }
                }
            }
        }

        /// <summary>
        /// Called after a successful add operation. Called inside of the lock.
        /// </summary>
        /// <param name="value">The value that was added.</param>
        protected virtual void AddSuccess(T value)
        {
        }

        /// <summary>
        /// Called after a successful add operation. Called outside of the lock.
        /// </summary>
        /// <param name="value">The value that was added.</param>
        protected virtual void AddSuccessNoLock(T value)
        {
        }

        /// <summary>
        /// Adds a value to the collection.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>Whether the value was added to the collection.</returns>
        virtual public bool Add(T value)
        {
            var result = false;
            // Null is never stored, so a null value returns false without taking the lock.
            if (value != null)
            {
                lock (_ValuesLock)
                {
                    // The duplicate check uses List.Contains, which is a linear scan with default
                    // equality. Adding n values one at a time costs O(n²) in total.
                    if (!_Values.Contains(value))
                    {
                        result = true;
                        _Values.Add(value);

                        // AddSuccess runs while the lock is held, so an override that blocks or
                        // waits on another thread holding a different lock risks deadlock.
                        AddSuccess(value);
                    }
                }

                // The NoLock hook runs only after the lock is released, so an override may call
                // back into the collection.
                if (result)
                {
                    AddSuccessNoLock(value);
                }
            }
            return result;
        }

        /// <summary>
        /// Adds multiple values to the collection.
        /// </summary>
        /// <param name="values">The value array.</param>
        public void AddMany(T[] values)
        {
            if (values != null)
            {
                // New values are gathered here so their NoLock hooks can run after the lock is
                // released. This keeps the rule that NoLock hooks run outside it.
                var added = new List<T>();

                lock (_ValuesLock)
                {
                    foreach (var value in values)
                    {
                        // Unlike Add, this has no null check, so a null element can be stored.
                        // Duplicates inside the input array are also skipped, because each one is
                        // checked against values already added.
                        if (!_Values.Contains(value))
                        {
                            _Values.Add(value);
                            added.Add(value);

                            AddSuccess(value);
                        }
                    }
                }

                foreach (var addValue in added)
                {
                    AddSuccessNoLock(addValue);
                }
            }
        }

        #region Remove

        /// <summary>
        /// Called after a successful remove operation. Called inside of the lock.
        /// </summary>
        /// <param name="value">The value that was removed.</param>
        protected virtual void RemoveSuccess(T value)
        {
        }

        /// <summary>
        /// Called after a successful remove operation. Called outside of the lock.
        /// </summary>
        /// <param name="value">The value that was removed.</param>
        virtual protected void RemoveSuccessNoLock(T value)
        {
        }

        /// <summary>
        /// Removes the first value in the collection.
        /// </summary>
        public T RemoveFirst()
        {
            lock (_ValuesLock)
            {
                if (_Values.Count > 0)
                {
                    var value = _Values[0];
                    // Remove takes the same lock again, which is allowed because Monitor locks are
                    // re-entrant. As a result, RemoveSuccessNoLock runs while this outer lock is
                    // still held.
                    Remove(value);
                    return value;
                }
                else
                {
                    // An empty collection returns default(T) rather than throwing.
                    return default(T);
                }
            }
        }

        /// <summary>
        /// Removes the last value in the collection.
        /// </summary>
        public T RemoveLast()
        {
            lock (_ValuesLock)
            {
                if (_Values.Count > 0)
                {
                    var value = _Values[_Values.Count - 1];
                    // Remove drops the first equal element, so this removes the last element only
                    // when that value occurs just once. The Add path guarantees that.
                    Remove(value);
                    return value;
                }
                else
                {
                    return default(T);
                }
            }
        }

        /// <summary>
        /// Removes the first value matching the condition from the collection.
        /// </summary>
        /// <param name="condition">The condition used for selection.</param>
        public T RemoveFirst(Function1<T, bool> condition)
        {
            lock (_ValuesLock)
            {
                for (int i = 0; i < _Values.Count; i++)
                {
                    var value = _Values[i];
                    // The condition runs under the lock. It must not block on another thread that
                    // needs this collection.
                    if (condition(value))
                    {
                        Remove(value);
                        return value;
                    }
                }
                return default(T);
            }
        }

        /// <summary>
        /// Removes the last value matching the condition from the collection.
        /// </summary>
        /// <param name="condition">The condition used for selection.</param>
        public T RemoveLast(Function1<T, bool> condition)
        {
            lock (_ValuesLock)
            {
                for (int i = _Values.Count - 1; i >= 0; i--)
                {
                    var value = _Values[i];
                    if (condition(value))
                    {
                        Remove(value);
                        return value;
                    }
                }
                return default(T);
            }
        }

        /// <summary>
        /// Removes a value from the collection.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>Whether the value was removed from the collection.</returns>
        public bool Remove(T value)
        {
            var result = false;
            // Null is never removed, so passing null returns false.
            if (value != null)
            {
                lock (_ValuesLock)
                {
                    // List.Remove drops only the first equal element and returns false if there is
                    // no match.
                    if (_Values.Remove(value))
                    {
                        result = true;

                        RemoveSuccess(value);
                    }
                }

                if (result)
                {
                    RemoveSuccessNoLock(value);
                }
            }
            return result;
        }

        /// <summary>
        /// Removes multiple values from the collection.
        /// </summary>
        /// <param name="values">The value array.</param>
        public void RemoveMany(T[] values)
        {
            // An empty array skips the work entirely. Values missing from the collection are
            // ignored silently.
            if (values != null && values.Length > 0)
            {
                var removed = new List<T>();

                lock (_ValuesLock)
                {
                    foreach (var value in values)
                    {
                        if (_Values.Remove(value))
                        {
                            removed.Add(value);

                            RemoveSuccess(value);
                        }
                    }
                }

                foreach (var removeValue in removed)
                {
                    RemoveSuccessNoLock(removeValue);
                }
            }
        }

        /// <summary>
        /// Removes all values from the collection.
        /// </summary>
        public virtual void RemoveAll()
        {
            T[] removed;
            lock (_ValuesLock)
            {
                // A snapshot is taken before the swap so each removed value gets both hooks. The
                // inner hooks fire while the lock is held and the NoLock hooks fire after it is
                // released.
                removed = ArrayFromList(_Values);
                _Values = new List<T>();

                foreach (var value in removed)
                {
                    RemoveSuccess(value);
                }
            }

            foreach (var value in removed)
            {
                RemoveSuccessNoLock(value);
            }
        }

        #endregion
        #region Query

        /// <summary>
        /// Gets whether any values exist in the collection.
        /// </summary>
        /// <returns>Whether any values exist in the collection.</returns>
        public bool Any()
        {
            return Any(null);
        }

        /// <summary>
        /// Gets whether any values exist in the collection matching the given predicate.
        /// </summary>
        /// <param name="predicate">The predicate or null to match everything.</param>
        /// <returns>Whether any values match the given predicate.</returns>
        public bool Any(Function1<T, bool> predicate)
        {
            lock (_ValuesLock)
            {
                foreach (var v in _Values)
                {
                    // A null predicate matches every value, so Any(null) just reports whether the
                    // collection is non-empty.
                    if (predicate == null || predicate(v))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Gets whether a value exists in the collection.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>Whether the value exists in the collection.</returns>
        public bool Contains(T value)
        {
            if (value != null)
            {
                lock (_ValuesLock)
                {
                    return _Values.Contains(value);
                }
            }
            return false;
        }

        /// <summary>
        /// Gets the value in the collection at a given index or throws if none exists.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns>The value or null if no value exists at that index.</returns>
        public T ValueAt(int index)
        {
            var value = ValueAtOrDefault(index);
            // A stored default value, such as zero or null, is treated the same as a missing one
            // and throws too.
            if (value == null)
            {
                throw new Exception(String.Format("Value does not exist at index {0}.", index.ToString()));
            }
            return value;
        }

        /// <summary>
        /// Gets the value in the collection at a given index or null if none exists.
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns>The value or null if no value exists at that index.</returns>
        public T ValueAtOrDefault(int index)
        {
            lock (_ValuesLock)
            {
                // A negative index never matches any position in the loop, so it returns
                // default(T) instead of throwing.
                if (index < _Values.Count)
                {
                    for (int i = 0; i < _Values.Count; i++)
                    {
                        if (i == index)
                        {
                            return _Values[i];
                        }
                    }
                }
            }
            return default(T);
        }

        /// <summary>
        /// Gets the first value in the collection or throws if the collection is empty.
        /// </summary>
        /// <returns>The first value in the collection.</returns>
        public T First()
        {
            var value = FirstOrDefault();
            // Because this tests the result against null, a collection whose first value is
            // default(T) also throws.
            if (value == null)
            {
                throw new Exception("The collection does not contain any values.");
            }
            return value;
        }

        /// <summary>
        /// Gets the first value in the collection matching the given predicate or throws if the collection is empty or if a matching value does not exist.
        /// </summary>
        /// <returns>The first value in the collection matching the given predicate.</returns>
        public T First(Function1<T, bool> predicate)
        {
            var value = FirstOrDefault(predicate);
            if (value == null)
            {
                throw new Exception("The collection does not contain any matching values.");
            }
            return value;
        }

        /// <summary>
        /// Gets the first value in the collection or null if the collection is empty.
        /// </summary>
        /// <returns>The first value in the collection.</returns>
        public T FirstOrDefault()
        {
            return FirstOrDefault(null);
        }

        /// <summary>
        /// Gets the first value in the collection matching the given predicate or null if the collection is empty or if a matching value does not exist.
        /// </summary>
        /// <returns>The first value in the collection matching the given predicate.</returns>
        public T FirstOrDefault(Function1<T, bool> predicate)
        {
            lock (_ValuesLock)
            {
                for (var i = 0; i < _Values.Count; i++)
                {
                    var value = _Values[i];
                    // The predicate runs under the lock, and a null predicate matches the first
                    // value.
                    if (predicate == null || predicate(value))
                    {
                        return value;
                    }
                }
            }
            return default(T);
        }

        /// <summary>
        /// Gets the last value in the collection or throws if the collection is empty.
        /// </summary>
        /// <returns>The last value in the collection.</returns>
        public T Last()
        {
            var value = LastOrDefault();
            if (value == null)
            {
                throw new Exception("The collection does not contain any values.");
            }
            return value;
        }

        /// <summary>
        /// Gets the last value in the collection matching the given predicate or throws if the collection is empty or if a matching value does not exist.
        /// </summary>
        /// <returns>The last value in the collection matching the given predicate.</returns>
        public T Last(Function1<T, bool> predicate)
        {
            var value = LastOrDefault(predicate);
            if (value == null)
            {
                throw new Exception("The collection does not contain any matching values.");
            }
            return value;
        }

        /// <summary>
        /// Gets the last value in the collection or null if the collection is empty.
        /// </summary>
        /// <returns>The last value in the collection.</returns>
        public T LastOrDefault()
        {
            return LastOrDefault(null);
        }

        /// <summary>
        /// Gets the last value in the collection matching the given predicate or null if the collection is empty or if a matching value does not exist.
        /// </summary>
        /// <returns>The last value in the collection matching the given predicate.</returns>
        public T LastOrDefault(Function1<T, bool> predicate)
        {
            lock (_ValuesLock)
            {
                // This scans from the end, so it returns the matching value nearest the tail.
                for (var i = (_Values.Count - 1); i > -1; i--)
                {
                    var value = _Values[i];
                    if (predicate == null || predicate(value))
                    {
                        return value;
                    }
                }
            }
            return default(T);
        }

        /// <summary>
        /// Gets the singleton value in the collection or throws if the collection does not contain a single value.
        /// </summary>
        /// <returns>The singleton in the collection.</returns>
        public T Single()
        {
            var value = SingleOrDefault();
            if (value == null)
            {
                throw new Exception("The collection does not contain a single value.");
            }
            return value;
        }

        /// <summary>
        /// Gets the singleton value in the collection matching the given predicate or throws if the collection does not contain a single value or if the value does not match the given predicate.
        /// </summary>
        /// <returns>The singleton in the collection matching the given predicate.</returns>
        public T Single(Function1<T, bool> predicate)
        {
            var value = SingleOrDefault(predicate);
            if (value == null)
            {
                throw new Exception("The collection does not contain a single matching value.");
            }
            return value;
        }

        /// <summary>
        /// Gets the singleton in the collection or null if the collection does not contain a single value.
        /// </summary>
        /// <returns>The singleton in the collection.</returns>
        public T SingleOrDefault()
        {
            return SingleOrDefault(null);
        }

        /// <summary>
        /// Gets the singleton value in the collection matching the given predicate or null if the collection does not contain a single value or if the value does not match the given predicate.
        /// </summary>
        /// <returns>The singleton in the collection matching the given predicate.</returns>
        public T SingleOrDefault(Function1<T, bool> predicate)
        {
            lock (_ValuesLock)
            {
                // A match is returned only when the collection holds exactly one value. With two
                // or more values it returns default(T) even if only one of them matches.
                if (_Values.Count == 1)
                {
                    var value = _Values[0];
                    if (predicate == null || predicate(value))
                    {
                        return value;
                    }
                }
            }
            return default(T);
        }

        /// <summary>
        /// Filters the collection based on the given predicate. The callback receives the value and an incrementing index.
        /// </summary>
        public TCollection Where(Function2<T, int, bool> predicate)
        {
            // The result is a new, independent collection. Its Add skips nulls and duplicates and
            // fires that collection's own hooks, not this one's.
            var collection = CreateCollection();
            lock (_ValuesLock)
            {
                for (var i = 0; i < _Values.Count; i++)
                {
                    var value = _Values[i];
                    // The index passed to the predicate is the value's position in this
                    // collection, not its position in the result.
                    if (predicate == null || predicate(value, i))
                    {
                        collection.Add(value);
                    }
                }
            }
            return collection;
        }

        #endregion

        /// <summary>
        /// Creates an array from a given list of type T.
        /// </summary>
        /// <param name="list">The list.</param>
        /// <returns>An array which can be cast to T[].</returns>
        protected abstract T[] ArrayFromList(List<T> list);

        /// <summary>
        /// Creates a collection.
        /// </summary>
        /// <returns>An empty collection.</returns>
        protected abstract TCollection CreateCollection();
    }
}
