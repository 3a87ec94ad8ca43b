/*
 * Sorts a list in place with recursive quicksort. QuickSort covers the whole list. DoQuickSort
 * takes the middle element as pivot and recurses on each side of the slot Partition returns.
 * Partition moves to the front every element the comparer ranks Negative against the pivot.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Static sorting functions.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Sort
    {
        /// <summary>
        /// Performs a quicksort on the specified array.
        /// </summary>
        /// <typeparam name="T">The element type.</typeparam>
        /// <param name="array">The array.</param>
        /// <param name="comparer">The comparer.</param>
        public static void QuickSort<T>(List<T> array, Function2<T, T, CompareResult> comparer)
        {
            // For an empty list right is -1 and for one element it is 0, so DoQuickSort's left <
            // right test stops at once.
            int right = array.Count - 1;
            DoQuickSort<T>(array, 0, right, comparer);
        }

        private static void DoQuickSort<T>(List<T> array, int left, int right, Function2<T, T, CompareResult> comparer)
        {
            if (left < right)
            {
                // Taking half the distance from left finds the middle without adding left and
                // right; for example, left 2 and right 7 give 4.
                int pivot_index = left + (right - left) / 2;
                int new_pivot_index = Partition<T>(array, left, right, pivot_index, comparer);
                DoQuickSort<T>(array, left, new_pivot_index - 1, comparer);
                DoQuickSort<T>(array, new_pivot_index + 1, right, comparer);
            }
        }

        private static int Partition<T>(List<T> array, int left, int right, int pivotIndex, Function2<T, T, CompareResult> comparer)
        {
            T pivot_value = array[pivotIndex];
            // Parking the pivot at right lets the loop scan left..right-1 without moving it.
            Swap<T>(array, pivotIndex, right);
            int store_index = left;
            for (int i = left; i < right; i++)
            {
                // Only Negative counts as smaller, so elements equal to the pivot end up after it.
                if (comparer(array[i], pivot_value) == CompareResult.Negative)
                {
                    Swap<T>(array, i, store_index);
                    store_index++;
                }
            }
            // store_index is the pivot's final slot. For example, [3,1,2] with pivot 1 becomes
            // [3,2,1] after parking. Neither 3 nor 2 is Negative, so the swap gives [1,2,3] and
            // returns 0.
            Swap<T>(array, store_index, right);
            return store_index;
        }

        private static void Swap<T>(List<T> array, int pos1, int pos2)
        {
            T temp = array[pos1];
            array[pos1] = array[pos2];
            array[pos2] = temp;
        }
    }
}
