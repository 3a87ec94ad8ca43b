/*
 * Wraps List<T> in five non-generic, COM-visible collection classes, one each for double, float,
 * long, short and int elements, since generic types can't be exposed to COM. Each class holds one
 * private list that its constructor creates and nothing replaces, and every member forwards to
 * that list, so ordering, bounds checks and exceptions follow List<T>. Arrays leave through
 * GetRange and ToArray as fresh copies, so callers can change them without touching the stored
 * values.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
    [ComVisible(true)]
    public class DoubleCollection
    {
        /// <summary>
        /// The only storage. The AddRange and InsertRange overloads read another instance's list
        /// directly, which private access within the same class allows.
        /// </summary>
        private List<double> _List;

        public int Count { get { return _List.Count; } }

        public DoubleCollection() { _List = new List<double>(); }

        /// <summary>
        /// Copies the array's elements, so later changes to buffer are not seen here; a null buffer
        /// throws ArgumentNullException.
        /// </summary>
        public DoubleCollection(double[] buffer) { _List = new List<double>(buffer); }

        public void Add(double b) { _List.Add(b); }

        public void AddRange(double[] buffer) { _List.AddRange(buffer); }

        /// <summary>
        /// Appends the other collection's current elements; passing this collection to itself
        /// doubles its contents, e.g. [1, 2] becomes [1, 2, 1, 2].
        /// </summary>
        public void AddRange(DoubleCollection collection) { _List.AddRange(collection._List); }

        /// <summary>
        /// Removes count items starting at index; negative arguments, or index + count past Count,
        /// throw, and count 0 does nothing.
        /// </summary>
        public void RemoveRange(int index, int count) { _List.RemoveRange(index, count); }

        /// <summary>
        /// Shifts later items right: InsertRange(1, [5, 6]) on [1, 2] gives [1, 5, 6, 2]; index may
        /// equal Count to append.
        /// </summary>
        public void InsertRange(int index, double[] buffer) { _List.InsertRange(index, buffer); }

        public void InsertRange(int index, DoubleCollection collection) { _List.InsertRange(index, collection._List); }

        /// <summary>
        /// Copies count items from index into a new array, e.g. GetRange(1, 2) on [10, 20, 30, 40]
        /// returns [20, 30].
        /// </summary>
        public double[] GetRange(int index, int count) { return _List.GetRange(index, count).ToArray(); }
        /// <summary>
        /// Throws ArgumentOutOfRangeException for an index below 0 or at or past Count.
        /// </summary>
        public double Get(int index) { return _List[index]; }

        /// <summary>
        /// Returns a new array on each call, empty when the collection is empty.
        /// </summary>
        public double[] ToArray() { return _List.ToArray(); }
    }

    [ComVisible(true)]
    public class FloatCollection
    {
        /// <summary>
        /// Float counterpart of DoubleCollection, with the same members and List&lt;T&gt; rules.
        /// </summary>
        private List<float> _List;

        public int Count { get { return _List.Count; } }

        public FloatCollection() { _List = new List<float>(); }

        public FloatCollection(float[] buffer) { _List = new List<float>(buffer); }

        public void Add(float b) { _List.Add(b); }

        public void AddRange(float[] buffer) { _List.AddRange(buffer); }

        public void AddRange(FloatCollection collection) { _List.AddRange(collection._List); }

        public void RemoveRange(int index, int count) { _List.RemoveRange(index, count); }

        public void InsertRange(int index, float[] buffer) { _List.InsertRange(index, buffer); }

        public void InsertRange(int index, FloatCollection collection) { _List.InsertRange(index, collection._List); }

        public float[] GetRange(int index, int count) { return _List.GetRange(index, count).ToArray(); }
        public float Get(int index) { return _List[index]; }

        public float[] ToArray() { return _List.ToArray(); }
    }

    [ComVisible(true)]
    public class LongCollection
    {
        /// <summary>
        /// Same design for 64-bit long values.
        /// </summary>
        private List<long> _List;

        public int Count { get { return _List.Count; } }

        public LongCollection() { _List = new List<long>(); }

        public LongCollection(long[] buffer) { _List = new List<long>(buffer); }

        public void Add(long b) { _List.Add(b); }

        public void AddRange(long[] buffer) { _List.AddRange(buffer); }

        public void AddRange(LongCollection collection) { _List.AddRange(collection._List); }

        public void RemoveRange(int index, int count) { _List.RemoveRange(index, count); }

        public void InsertRange(int index, long[] buffer) { _List.InsertRange(index, buffer); }

        public void InsertRange(int index, LongCollection collection) { _List.InsertRange(index, collection._List); }

        public long[] GetRange(int index, int count) { return _List.GetRange(index, count).ToArray(); }
        public long Get(int index) { return _List[index]; }

        public long[] ToArray() { return _List.ToArray(); }
    }

    [ComVisible(true)]
    public class ShortCollection
    {
        /// <summary>
        /// Same design for 16-bit values; callers holding ints must narrow them before Add.
        /// </summary>
        private List<short> _List;

        public int Count { get { return _List.Count; } }

        public ShortCollection() { _List = new List<short>(); }

        public ShortCollection(short[] buffer) { _List = new List<short>(buffer); }

        public void Add(short b) { _List.Add(b); }

        public void AddRange(short[] buffer) { _List.AddRange(buffer); }

        public void AddRange(ShortCollection collection) { _List.AddRange(collection._List); }

        public void RemoveRange(int index, int count) { _List.RemoveRange(index, count); }

        public void InsertRange(int index, short[] buffer) { _List.InsertRange(index, buffer); }

        public void InsertRange(int index, ShortCollection collection) { _List.InsertRange(index, collection._List); }

        public short[] GetRange(int index, int count) { return _List.GetRange(index, count).ToArray(); }
        public short Get(int index) { return _List[index]; }

        public short[] ToArray() { return _List.ToArray(); }
    }

    [ComVisible(true)]
    public class IntegerCollection
    {
        /// <summary>
        /// Same design for int values, the same type Count and indexes use.
        /// </summary>
        private List<int> _List;

        public int Count { get { return _List.Count; } }

        public IntegerCollection() { _List = new List<int>(); }

        public IntegerCollection(int[] buffer) { _List = new List<int>(buffer); }

        public void Add(int b) { _List.Add(b); }

        public void AddRange(int[] buffer) { _List.AddRange(buffer); }

        public void AddRange(IntegerCollection collection) { _List.AddRange(collection._List); }

        public void RemoveRange(int index, int count) { _List.RemoveRange(index, count); }

        public void InsertRange(int index, int[] buffer) { _List.InsertRange(index, buffer); }

        public void InsertRange(int index, IntegerCollection collection) { _List.InsertRange(index, collection._List); }

        public int[] GetRange(int index, int count) { return _List.GetRange(index, count).ToArray(); }
        public int Get(int index) { return _List[index]; }

        public int[] ToArray() { return _List.ToArray(); }
    }
}
