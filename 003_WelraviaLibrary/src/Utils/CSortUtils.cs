/*
 * Sorts a List<T> in place by one named property, choosing a type-specific comparer from that
 * property's declared type. Sort reflects on T to find the property type and hands the list to the
 * string, int, date or double comparer. Each comparer then reads the property by reflection from
 * both items on every comparison, converts the values through CLibraryUtils helpers, puts null
 * values first and swaps the operands for descending order. CSorterGeneric compares any property
 * by the text of its values and is not used by Sort.
 */
using System;
using System.Collections.Generic;

namespace Welravia.Library.Utils
{
    public class CSortUtils
    {
        /// <summary>
        /// Sorts a list - String, Date, Int or Double. Add options if necessary.
        /// </summary>
        public static void Sort<T>(List<T> list, string colSort)
        {
            // colSort must be the exact, case-sensitive name of a public property on T; otherwise
            // GetProperty returns null and reading PropertyType throws NullReferenceException. The
            // type declared on T decides the comparer, even when the items are derived types.
            Type value = typeof(T).GetProperty(colSort).PropertyType;

            // Plain and nullable forms map to the same comparer, and short and short? go to the
            // int comparer.
            if (value == typeof(string))
            {
                CSorterString<T> Sorter = new CSorterString<T>(colSort, SortOrder.Ascending);
                // List.Sort is not stable, so items whose keys compare equal may end up in any
                // relative order.
                list.Sort(Sorter);
            }
            else if (value == typeof(int) || value == typeof(int?) || value == typeof(short) || value == typeof(short?))
            {
                CSorterInt<T> Sorter = new CSorterInt<T>(colSort, SortOrder.Ascending);
                list.Sort(Sorter);
            }
            else if (value == typeof(DateTime) || value == typeof(DateTime?))
            {
                CSorterDate<T> Sorter = new CSorterDate<T>(colSort, SortOrder.Ascending);
                list.Sort(Sorter);
            }
            else if (value == typeof(double) || value == typeof(double?))
            {
                CSorterDouble<T> Sorter = new CSorterDouble<T>(colSort, SortOrder.Ascending);
                list.Sort(Sorter);
            }
            else
            {
                // Any other property type, for example decimal, long or bool, ends here, and the
                // exception is thrown before the list is touched, so its order is unchanged.
                throw new Exception(typeof(T).Name + " Sorting for type " + value.ToString() + " is not implemented");
            }
        }

        /// <summary>
        /// Sorts a list - String, Date, Int or Double. Add options if necessary.
        /// </summary>
        public static void Sort<T>(List<T> list, string colSort, SortOrder sortingOrder)
        {
            // Same dispatch as the overload above, but with the caller's order passed to each
            // comparer; the first overload behaves like this one called with SortOrder.Ascending.
            Type value = typeof(T).GetProperty(colSort).PropertyType;

            if (value == typeof(string))
            {
                CSorterString<T> Sorter = new CSorterString<T>(colSort, sortingOrder);
                list.Sort(Sorter);
            }
            else if (value == typeof(int) || value == typeof(int?) || value == typeof(short) || value == typeof(short?))
            {
                CSorterInt<T> Sorter = new CSorterInt<T>(colSort, sortingOrder);
                list.Sort(Sorter);
            }
            else if (value == typeof(DateTime) || value == typeof(DateTime?))
            {
                CSorterDate<T> Sorter = new CSorterDate<T>(colSort, sortingOrder);
                list.Sort(Sorter);
            }
            else if (value == typeof(double) || value == typeof(double?))
            {
                CSorterDouble<T> Sorter = new CSorterDouble<T>(colSort, sortingOrder);
                list.Sort(Sorter);
            }
            else
            {
                throw new Exception(typeof(T).Name + " Sorting for type " + value.ToString() + " is not implemented");
            }
        }
    }

    /// <summary>
    /// Orders items by one property converted to double? through CLibraryUtils.ForceDoubleN;
    /// anything that helper returns null for counts as missing and sorts first.
    /// </summary>
    public class CSorterDouble<T> : IComparer<T>
    {
        public string CompareColumn { get; set; }
        public SortOrder SortingOrder { get; set; }

        public CSorterDouble(string compareColumn, SortOrder sortingOrder)
        {
            this.CompareColumn = compareColumn;
            this.SortingOrder = sortingOrder;
        }

        public int Compare(T item1, T item2)
        {
            // The property is looked up on each item's runtime type on every call, so each
            // comparison costs two reflection lookups, and a null item throws at GetType.
            double? value1 = CLibraryUtils.ForceDoubleN(item1.GetType().GetProperty(CompareColumn).GetValue(item1, null), null);
            double? value2 = CLibraryUtils.ForceDoubleN(item2.GetType().GetProperty(CompareColumn).GetValue(item2, null), null);

            // Null handling comes before the order check, so missing values lead in both ascending
            // and descending sorts: comparing null with 3.5 returns -1 either way.
            if (value1 == null)
            {
                if (value2 == null) return 0;
                else return -1;
            }
            else
            {
                if (value2 == null) return 1;
                else
                {
                    // Descending swaps the operands instead of negating the result: for item
                    // values 2 and 5, 5.CompareTo(2) is positive, so 2 is placed after 5.
                    if (this.SortingOrder == SortOrder.Descending)
                    {
                        return value2.Value.CompareTo(value1);
                    }
                    else
                    {
                        return value1.Value.CompareTo(value2);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Same scheme as CSorterDouble, using ForceIntN; short properties are sent here by Sort and
    /// compared as int.
    /// </summary>
    public class CSorterInt<T> : IComparer<T>
    {
        public string CompareColumn { get; set; }
        public SortOrder SortingOrder { get; set; }

        public CSorterInt(string compareColumn, SortOrder sortingOrder)
        {
            this.CompareColumn = compareColumn;
            this.SortingOrder = sortingOrder;
        }

        public int Compare(T item1, T item2)
        {
            int? value1 = CLibraryUtils.ForceIntN(item1.GetType().GetProperty(CompareColumn).GetValue(item1, null));
            int? value2 = CLibraryUtils.ForceIntN(item2.GetType().GetProperty(CompareColumn).GetValue(item2, null));

            if (value1 == null)
            {
                if (value2 == null) return 0;
                else return -1;
            }
            else
            {
                if (value2 == null) return 1;
                else
                {
                    if (this.SortingOrder == SortOrder.Descending)
                    {
                        return value2.Value.CompareTo(value1);
                    }
                    else
                    {
                        return value1.Value.CompareTo(value2);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Same scheme, using ForceString; String.CompareTo compares by the current culture, so the
    /// order of accented or mixed-case text can differ between cultures.
    /// </summary>
    public class CSorterString<T> : IComparer<T>
    {
        public string CompareColumn { get; set; }
        public SortOrder SortingOrder { get; set; }

        public CSorterString(string compareColumn, SortOrder sortingOrder)
        {
            this.CompareColumn = compareColumn;
            this.SortingOrder = sortingOrder;
        }

        public int Compare(T item1, T item2)
        {
            string value1 = CLibraryUtils.ForceString(item1.GetType().GetProperty(CompareColumn).GetValue(item1, null), null);
            string value2 = CLibraryUtils.ForceString(item2.GetType().GetProperty(CompareColumn).GetValue(item2, null), null);

            if (value1 == null)
            {
                if (value2 == null) return 0;
                else return -1;
            }
            else
            {
                if (value2 == null) return 1;
                else
                {
                    if (this.SortingOrder == SortOrder.Descending)
                    {
                        return value2.CompareTo(value1);
                    }
                    else
                    {
                        return value1.CompareTo(value2);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Same scheme, using ForceDateN; DateTime.CompareTo compares tick counts only and ignores
    /// Kind.
    /// </summary>
    public class CSorterDate<T> : IComparer<T>
    {
        public string CompareColumn { get; set; }
        public SortOrder SortingOrder { get; set; }

        public CSorterDate(string compareColumn, SortOrder sortingOrder)
        {
            this.CompareColumn = compareColumn;
            this.SortingOrder = sortingOrder;
        }

        public int Compare(T item1, T item2)
        {
            DateTime? value1 = CLibraryUtils.ForceDateN(item1.GetType().GetProperty(CompareColumn).GetValue(item1, null));
            DateTime? value2 = CLibraryUtils.ForceDateN(item2.GetType().GetProperty(CompareColumn).GetValue(item2, null));

            if (value1 == null)
            {
                if (value2 == null) return 0;
                else return -1;
            }
            else
            {
                if (value2 == null) return 1;
                else
                {
                    if (this.SortingOrder == SortOrder.Descending)
                    {
                        return value2.Value.CompareTo(value1);
                    }
                    else
                    {
                        return value1.Value.CompareTo(value2);
                    }
                }
            }

        }
    }

    /// <summary>
    /// Casts the property value to S and compares the ToString text, always ascending and with no
    /// SortOrder option, so numbers compare as text: 10 sorts before 9 because "10" comes before
    /// "9". A value that is not an S makes the cast throw.
    /// </summary>
    public class CSorterGeneric<S, T> : IComparer<T>
    {
        public string CompareColumn { get; set; }

        public CSorterGeneric(string compareColumn)
        {
            this.CompareColumn = compareColumn;
        }

        public int Compare(T item1, T item2)
        {
            S value1 = (S)item1.GetType().GetProperty(CompareColumn).GetValue(item1, null);
            S value2 = (S)item2.GetType().GetProperty(CompareColumn).GetValue(item2, null);

            // Null values sort first, as in the other comparers.
            if (value1 == null)
            {
                if (value2 == null) return 0;
                else return -1;
            }
            else
            {
                if (value2 == null) return 1;
                else
                {
                    return value1.ToString().CompareTo(value2.ToString());
                }
            }
        }
    }
}
