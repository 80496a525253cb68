/*
 * Sorts double and IComparable arrays and lists ascending in place with the framework sort; the
 * two array methods are explicit ISorter members, reachable only through that interface.
 */
using System;
using System.Collections.Generic;

namespace PQView.DSP.Sort
{
    public class DefaultSorter : ISorter
    {
        void ISorter.Sort(ref double[] input)
        {
            Array.Sort(input);
        }
        void ISorter.SortGeneric(ref IComparable[] input)
        {
            Array.Sort<IComparable>(input);
        }
        public void SortList(ref List<double> input)
        {
            input.Sort();
        }
        public void SortListGeneric(ref List<IComparable> input)
        {
            input.Sort();
        }
    }
}
