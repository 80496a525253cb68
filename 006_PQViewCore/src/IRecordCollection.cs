/*
 * Declares a growable, sortable collection of comparable records that can be read by one flat
 * index or by a segment and offset pair, and that reports its segment layout.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.Collections;

namespace PQView.Core
{
    public interface IRecordCollection<T> : IEnumerable<T> where T : IComparable<T>
    {
        T this[int index] { get; }
        void SetAt(int i, T value);
        /// <summary>
        /// The two-index forms take a segment number first and a slot within that segment second.
        /// </summary>
        void SetAt(int i, int j, T value);
        T this[int i, int j] { get; }

        int SegmentSize { get; }
        int Head { get; }
        int Segments { get; }
        int Length { get; }
        int Capacity { get; } // Reserved 

        void AddSegment();
        void ReDim(int capacity);
        void Add(T item);
        void AddRange(IEnumerable<T> items);
        void AddCollection(IRecordCollection<T> items); // Can perform bulk copy
        IRecordCollection<T> Clone();
        void Sort();
    }
}
