using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Numerics;

namespace WelmeTia.Utilities
{
    /// <summary>
    /// Generic array and collection helpers; most return null for null input and send caught
    /// exceptions to DebugTools.
    /// </summary>
    public static class GenericTools
    {
        /// <summary>
        /// Returns a new dictionary object holding the same keys and values as the source, or null if the source is null.
        /// </summary>
        public static Dictionary<T1, T2> DictionaryCopy<T1, T2>(Dictionary<T1, T2> source)
        {
            // Only the dictionary is new: keys and values are the same references, so
            // reference-type values are shared with the source.
            if(source == null)
                return null;

            Dictionary<T1, T2> dictionary = new();

            foreach(KeyValuePair<T1, T2> pair in source)
            {
                dictionary.Add(pair.Key, pair.Value);
            }

            return dictionary;
        }

        /// <summary>
        /// Returns the first index at or after startIndex whose item Equals pattern, or -1; null
        /// items are skipped, so a null pattern is never found.
        /// </summary>
        public static int FindArrayIndex<T>(this T[] array, T pattern, int startIndex = 0)
        {
            if(array != null)
            {
                try
                {
                    // A negative startIndex throws, is reported through DebugTools, and gives -1.
                    for(int i = startIndex; i < array.Length; i++)
                    {
                        var item = array[i];

                        if(item == null) continue;

                        if(item.Equals(pattern)) return i;
                    }
                }
                catch(Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
            }

            return -1;
        }

        /// <summary>
        /// Add a prefix to a array, copy a new array and then put it in front of the existing array
        /// </summary>
        /// <param name="prefix">prefix</param>
        /// <param name="byteArray">an exsitnig array</param>
        public static T[] AddPrefixToArray<T>(T prefix, T[] byteArray)
        {
            if (byteArray != null)
            {
                try
                {
                    var newArray = new T[byteArray.Length + 1];

                    newArray[0] = prefix;

                    Array.Copy(byteArray, 0, newArray, 1, byteArray.Length);

                    return newArray;
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                    return null;
                }
            }
            else
                return null;
        }

        /// <summary>
        /// Prefix array first, then byteArray; returns null if either array is null.
        /// </summary>
        public static T[] AddPrefixToArray<T>(T[] prefix, T[] byteArray)
        {
            return MergeTwoArrays<T>(prefix, byteArray); //so inneficient
        }

        /// <summary>
        /// Add a Sufix to a array, copy a new array and then put it at the end of the existing array
        /// </summary>
        /// <param name="suffix">suffix</param>
        /// <param name="byteArray">an exsitnig array</param>
        public static T[] AddSuffixToArray<T>(T suffix, T[] byteArray)
        {
            if (byteArray != null)
            {
                try
                {
                    var newArray = new T[byteArray.Length + 1];

                    newArray[newArray.Length - 1] = suffix;

                    Array.Copy(byteArray, 0, newArray, 0, byteArray.Length);

                    return newArray;
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                    return null;
                }
            }
            else
                return null;
        }

        /// <summary>
        /// Arguments are swapped before merging so that the suffix array ends up after byteArray.
        /// </summary>
        public static T[] AddSuffixToArray<T>(T[] suffix, T[] byteArray)
        {
            return MergeTwoArrays<T>(byteArray, suffix); //so inneficient
        }
        /// <summary>
        /// Returns a new array of array1 followed by array2, or null if either array is null; two
        /// empty arrays give an empty array.
        /// </summary>
        public static T[] MergeTwoArrays<T>(this T[] array1, T[] array2)
        {
            if(array1 != null && array2 != null)
            {
                try
                {
                    var newArray = new T[array1.Length + array2.Length];

                    Array.Copy(array1, 0, newArray, 0, array1.Length);
                    Array.Copy(array2, 0, newArray, array1.Length, array2.Length);

                    return newArray;
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                    return null;
                }
            }
            else 
                return null;
        }

        public static T[] SingleItemToArray<T>(T item)
        {
            T[] array = new T[1];

            array[0] = item;

            return array;
        }

        /// <summary>
        /// Two arrays are equal only when both are non-null, have the same length and Equals holds
        /// for every pair; any null element makes the result false, even when both arrays hold null
        /// there.
        /// </summary>
        public static bool CompareArrays<T>(T[] Array1, T[] Array2)
        {
            bool ret = false;

            if(Array1 != null && Array2 != null && Array1.Length == Array2.Length)
            {
                ret = true;

                for(var i = 0; i < Array1.Length; i++)
                {
                    var item1 = Array1[i];
                    var item2 = Array2[i];

                    if(item1 == null || !item1.Equals(item2))
                    {
                        ret = false;
                        break;
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Lazily yields list[start] up to but not including list[endbound]; indexes are only
        /// checked when the sequence is enumerated.
        /// </summary>
        public static IEnumerable<T> Sublist<T>(List<T> list, int start, int endbound)
        {
            for(var i = start; i < endbound; i++)
                yield return list[i];
        }


        //Swap: Swaps the values of two variables.
        public static void Swap<T>(ref T v0, ref T v1)
        {
            T temp = v0;
            T temp1 = v1;
            v1 = temp;
            v0 = temp1;
        }

        /// <summary>
        /// Uses the default comparer, so T must be comparable or the comparer throws.
        /// </summary>
        public static void EnsureOrder<T>(ref T V0, ref T V1)
        {
            if(Comparer<T>.Default.Compare(V0, V1) > 0)
                Swap<T>(ref V0, ref V1);
        }
        //EnsureOrder: Ensures the first value is no greater than the second.
        //When the function returns, lower will be equal to or less than higher in value.

        //InRange: Determines whether a certain value is within a specified range.
        public static bool InRange<T>(T AVal, T AMin, T AMax)
        {
            // Bounds are reordered first, so InRange(5, 10, 1) is true; both ends are inclusive.
            EnsureOrder<T>(ref AMin, ref AMax);
            if(Comparer<T>.Default.Compare(AVal, AMax) > 0)
                return false;
            if(Comparer<T>.Default.Compare(AVal, AMin) < 0)
                return false;
            return true;

        }
    }
}
