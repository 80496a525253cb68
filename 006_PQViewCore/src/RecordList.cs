/*
 * Implements the same record collection over one List<T>, so it reports a single segment and maps
 * both flat access and segment-and-offset access onto list positions. SegmentSize only sets the
 * initial list capacity and the size of the block that AddSegment appends. AddCollection copies a
 * JaggedRecordList one segment at a time, copies another RecordList in one call, and reads any
 * other collection through its two-index indexer.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;

namespace PQView.Core
{
    public class RecordList<T> : IRecordCollection<T> where T : IComparable<T>
    {
        /// <summary>
        /// Public so that AddCollection can copy another RecordList's list with one AddRange call.
        /// </summary>
        public List<T> lst;
        protected int m_Head = 0;
        protected int m_SegmentSize = 4096;

        public RecordList()
        {
            lst = new List<T>(4096);
        }

        public RecordList(int SegmentSize)
        {
            if (SegmentSize > 0)
            {
                m_SegmentSize = SegmentSize;
            }
            lst = new List<T>(m_SegmentSize);
        }

        public RecordList(IEnumerable<T> input)
        {
            if (input != null)
            {
                if (input is IRecordCollection<T>)
                {
                    m_SegmentSize = (input as IRecordCollection<T>).SegmentSize;
                }
                // When input is a plain List<T>, as passed by Clone, it is not an
                // IRecordCollection, so the segment size stays at the default.
                lst = new List<T>(input);
            }
        }

        public T this[int index]
        {
            get
            {
                return lst[index];
            }
        }

        public void SetAt(int i, T value)
        {
            lst[i] = value;

        }

        /// <summary>
        /// The segment number i is not used; j is the position in the single list.
        /// </summary>
        public void SetAt(int i, int j, T value)
        {
            lst[j] = value;
        }

        public T this[int i, int j]
        {
            get
            {
                return lst[j];
            }
        }

        public int SegmentSize
        {
            get
            {
                return m_SegmentSize;
            }
        }

        public int Head
        {
            get
            {
                // Index of the last record, or -1 when the list is empty.
                return lst.Count - 1;
            }
        }

        public int Segments
        {
            get
            {
                return 1;
            }
        }

        public int Length
        {
            get
            {
                return lst.Count;
            }
        }

        public int Capacity
        {
            get
            {
                return lst.Count;
            }
        }

        public void AddSegment()
        {
            // Appends SegmentSize default values, which raises both Length and Capacity by that
            // amount.
            lst.AddRange(new T[m_SegmentSize]);
        }

        public void ReDim(int capacity)
        {
            // Pads the list with default values or removes trailing records so that Length equals
            // capacity.
            if (capacity > lst.Count)
                lst.AddRange(new T[capacity - lst.Count]);
            else if (capacity < lst.Count)
                lst.RemoveRange(capacity, lst.Count - capacity);
        }

        public void Add(T item)
        {
            lst.Add(item);
        }

        public void AddRange(IEnumerable<T> items)
        {
            lst.AddRange(items);
        }

        public void AddCollection(IRecordCollection<T> items)
        {
            if (items == null || items.Length == 0)
                return;

            if (items is JaggedRecordList<T>)
            {
                // Full segments are copied whole, and the last one only up to Head, its count of
                // used slots.
                for (int i = 0; i < (items as JaggedRecordList<T>).Segments; i++)
                {
                    if (i != (items as JaggedRecordList<T>).Segments - 1)
                        lst.AddRange((items as JaggedRecordList<T>).lst[i]);
                    else
                        lst.AddRange((items as JaggedRecordList<T>).lst[i].Take((items as JaggedRecordList<T>).Head));
                }
            }
            else if (items is RecordList<T>)
                lst.AddRange((items as RecordList<T>).lst);
            else
            {
                // Walks every segment of the source, taking SegmentSize records from each segment
                // but the last and Head records from the last.
                for (int j, i = 0; i < items.Segments; i++)
                    for (j = 0; j < (i == items.Segments - 1 ? items.Head : items.SegmentSize); j++)
                    {
                        lst.Add(items[i, j]);
                    }
            }
        }

        public IEnumerator<T> GetEnumerator()
        {
            for (int i = 0; i < lst.Count; i++)
            {
                yield return lst[i];
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void Sort()
        {
            // List<T>.Sort uses the default comparer, which calls CompareTo on T.
            lst.Sort();
        }

        public IRecordCollection<T> Clone()
        {
            RecordList<T> c = new RecordList<T>(lst as IEnumerable<T>);
            return c;
        }
    }
}
