/*
 * Stores records in a list of fixed-size arrays, so the collection grows one segment at a time
 * without moving records already stored. Only the last segment can be partly filled, and m_Head
 * counts its used slots. Length, the flat indexer, the enumerator and the append methods all
 * derive positions from that count and the segment size. Appends first fill the rest of the last
 * segment and then add new segments. Sort reorders the records in place with a nested heap sort
 * that reads and writes through the flat indexer and SetAt.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;

namespace PQView.Core
{
    public class JaggedRecordList<T> : IRecordCollection<T> where T : IComparable<T>
    {
        /// <summary>
        /// Each array in this list holds SegmentSize slots; it is public so RecordList can copy
        /// whole segments from it.
        /// </summary>
        public List<T[]> lst;
        /// <summary>
        /// Number of used slots in the last segment, from 0 up to SegmentSize; it only has meaning
        /// while lst is not empty.
        /// </summary>
        protected int m_Head = 0;
        protected int m_SegmentSize = 4096;

        public JaggedRecordList()
        {
            lst = new List<T[]>();
        }

        public JaggedRecordList(int SegmentSize)
            : this()
        {
            // A zero or negative size keeps the default of 4096.
            if (SegmentSize > 0)
            {
                m_SegmentSize = SegmentSize;
            }
        }

        public JaggedRecordList(IEnumerable<T> input)
            : this()
        {
            if (input != null)
            {
                // The source's segment size is taken before AddRange, so the new segments match
                // the source's layout.
                if (input is IRecordCollection<T>)
                {
                    m_SegmentSize = (input as IRecordCollection<T>).SegmentSize;
                }
                AddRange(input);
            }
        }

        public T this[int index]
        {
            get
            {
                // Splits a flat index into a segment and an offset; with SegmentSize 4096, index
                // 5000 gives offset 904 in segment 1.
                int Offset = index % SegmentSize;
                int Segment = (index - Offset) / SegmentSize;
                return lst[Segment][Offset];
            }
        }

        public void SetAt(int i, T value)
        {
            int Offset = i % SegmentSize;
            int Segment = (i - Offset) / SegmentSize;
            lst[Segment][Offset] = value;
        }

        /// <summary>
        /// Addresses a segment and a slot directly, without splitting a flat index.
        /// </summary>
        public void SetAt(int i, int j, T value)
        {
            lst[i][j] = value;
        }

        public T this[int i, int j]
        {
            get
            {
                return lst[i][j];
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
                return m_Head;
            }
        }

        public int Segments
        {
            get
            {
                return lst.Count;
            }
        }

        public int Length
        {
            get
            {
                // Every segment but the last is full, so 3 segments of 4096 with m_Head 10 give 2
                // * 4096 + 10 = 8202.
                if (lst.Count == 0)
                    return 0;
                else
                    return (lst.Count - 1) * SegmentSize + m_Head;
            }
        }

        public int Capacity
        {
            get
            {
                // Counts every slot in every segment, used or not.
                return lst.Count * SegmentSize;
            }
        }

        public void AddSegment()
        {
            // m_Head is left unchanged here; the callers set it after adding segments.
            lst.Add(new T[m_SegmentSize]);
        }

        public void ReDim(int capacity)
        {
            // Shrinking drops the segments after the one that holds the new last record, and
            // growing adds segments and counts their default-valued slots as used.
            if (capacity == Length || capacity < 0)
                return;
            if (capacity < Capacity)
            {
                // With SegmentSize 4096, capacity 5000 keeps 2 segments with m_Head 904, capacity
                // 8192 keeps 2 full segments with m_Head 4096, and capacity 0 removes every
                // segment.
                int Offset = capacity % SegmentSize;
                int Segments = (capacity - Offset) / SegmentSize;
                Segments += (Offset == 0 ? 0 : 1);
                while (lst.Count > Segments)
                    lst.RemoveAt(Segments);
                // A cut at a segment boundary leaves the last kept segment full.
                m_Head = (Offset == 0 && Segments > 0) ? SegmentSize : Offset;
            }
            else
            {
                // Segments are added until they hold capacity; the last one is filled up to it.
                while (Capacity < capacity)
                    AddSegment();
                // Growing one segment of 4096 to capacity 10000 adds two segments for 12288 slots
                // and sets m_Head to 10000 - 8192 = 1808.
                m_Head = capacity - (lst.Count - 1) * SegmentSize;
            }
        }

        public void Add(T item)
        {
            // A new segment is needed when none exists or the last one is full.
            if (lst.Count == 0 || m_Head >= SegmentSize)
            {
                AddSegment();
                m_Head = 0;
            }
            // Writes at the current head, then advances it.
            lst[lst.Count - 1][m_Head++] = item;
        }

        public void AddRange(IEnumerable<T> items)
        {
            if (items == null)
                return;

            // Jagged lists are copied through their indexer
            if (items is JaggedRecordList<T>)
            {
                AddCollection(items as JaggedRecordList<T>);
                return;
            }

            // The source is counted once, and each element is then fetched by its position with
            // ElementAt.
            int n = items.Count();
            // The strict comparison sends an input that exactly fills the remaining room to the
            // split path, which leaves m_Head at SegmentSize.
            if (SegmentSize - m_Head > n)
            {
                if (lst.Count == 0) AddSegment();
                for (int i = 0; i < n; i++)
                {
                    lst[lst.Count - 1][m_Head + i] = items.ElementAt(i);
                }
                m_Head += n;
            }
            else
            {
                // The input splits into n1 items that finish the current segment, m full new
                // segments and an n2 remainder; with SegmentSize 4096, m_Head 4000 and 5000 items,
                // that is 96, one segment of 4096, then 808.
                int n1 = SegmentSize - m_Head;
                int n2 = (n - n1) % SegmentSize;
                int m = (n - n1 - n2) / SegmentSize;

                if (lst.Count == 0) AddSegment();
                for (int j = 0; j < n1; j++)
                {
                    lst[lst.Count - 1][m_Head + j] = items.ElementAt(j);
                }

                for (int j = 0; j < m; j++)
                {
                    AddSegment();
                    int Offset = n1 + j * SegmentSize;
                    for (int k = 0; k < SegmentSize; k++)
                    {
                        lst[lst.Count - 1][k] = items.ElementAt(Offset + k);
                    }
                }


                if (n2 > 0)
                {
                    AddSegment();
                    int Offset = n - n2;
                    for (int j = 0; j < n2; j++)
                    {
                        lst[lst.Count - 1][j] = items.ElementAt(Offset + j);
                    }
                }
                // A zero remainder means the last segment added is full.
                m_Head = n2 > 0 ? n2 : SegmentSize;
            }
        }

        /// <summary>
        /// Uses the same split as AddRange, but sizes the source by Length and reads it through its
        /// flat indexer.
        /// </summary>
        public void AddCollection(IRecordCollection<T> items)
        {
            if (items == null)
                return;

            int n = items.Length;
            if (SegmentSize - m_Head > n)
            {
                if (lst.Count == 0) AddSegment();
                for (int i = 0; i < n; i++)
                {
                    lst[lst.Count - 1][m_Head + i] = items[i];
                }
                m_Head += n;
            }
            else
            {
                int n1 = SegmentSize - m_Head;
                int n2 = (n - n1) % SegmentSize;
                int m = (n - n1 - n2) / SegmentSize;

                if (lst.Count == 0) AddSegment();
                for (int j = 0; j < n1; j++)
                {
                    lst[lst.Count - 1][m_Head + j] = items[j];
                }

                for (int j = 0; j < m; j++)
                {
                    AddSegment();
                    int Offset = n1 + j * SegmentSize;
                    for (int k = 0; k < SegmentSize; k++)
                    {
                        lst[lst.Count - 1][k] = items[Offset + k];
                    }
                }


                if (n2 > 0)
                {
                    AddSegment();
                    int Offset = n - n2;
                    for (int j = 0; j < n2; j++)
                    {
                        lst[lst.Count - 1][j] = items[Offset + j];
                    }
                }
                m_Head = n2 > 0 ? n2 : SegmentSize;
            }
        }

        public IEnumerator<T> GetEnumerator()
        {
            // m_Head is clamped to SegmentSize before iterating. Each segment but the last yields
            // all its slots, and the last yields only m_Head slots. The iteration is lazy, so it
            // reads the list as it stands at each step.
            if (m_Head > SegmentSize) m_Head = SegmentSize;
            int jj = 0;
            for (int i = 0; i < Segments; i++)
            {
                jj = (i == Segments - 1) ? m_Head : SegmentSize;
                for (int j = 0; j < jj; j++)
                {
                    yield return lst[i][j];
                }
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void Sort()
        {
            // Sorts this list in place through the nested heap sort.
            HeapSort<T> h = new HeapSort<T>();
            h.PerformHeapSort(this);
        }

        public IRecordCollection<T> Clone()
        {
            // Builds a new list with the same segment size and copies every record into it.
            JaggedRecordList<T> c = new JaggedRecordList<T>(m_SegmentSize);
            c.AddCollection(this);
            return c;
        }

        /// <summary>
        /// Heap sort over the flat indices of a jagged list; heapSize holds the last index still
        /// inside the heap.
        /// </summary>
        public class HeapSort<T1> where T1 : IComparable<T1>
        {
            private int heapSize;

            private void BuildHeap(JaggedRecordList<T1> arr)
            {
                this.heapSize = (arr.Length - 1);

                // Sifts down every index that can have a child, from the last such index back to
                // the root.
                for (int i = this.heapSize / 2; i >= 0; i--)
                    this.Heapify(arr, i);
            }

            private void Swap(JaggedRecordList<T1> arr, int x, int y)
            {
                T1 temp = arr[x];
                // Both writes go through SetAt, which maps flat indices to a segment and an
                // offset.
                arr.SetAt(x, arr[y]);
                arr.SetAt(y, temp);
            }

            private void Heapify(JaggedRecordList<T1> arr, int index)
            {
                // The children of an index are 2 * index and 2 * index + 1, so index 0 only has
                // index 1 as a real child. The sift-down recurses until neither child is greater
                // than its parent.
                int leftIndex = 2 * index;
                int rightIndex = 2 * index + 1;
                int largest = index;

                if ((leftIndex <= this.heapSize))
                {
                    if (arr[leftIndex].CompareTo(arr[index]) > 0)
                        largest = leftIndex;
                }

                if (rightIndex <= this.heapSize)
                {
                    if (arr[rightIndex].CompareTo(arr[largest]) > 0)
                        largest = rightIndex;
                }
                if (largest != index)
                {
                    this.Swap(arr, index, largest);
                    this.Heapify(arr, largest);
                }
            }

            public void PerformHeapSort(JaggedRecordList<T1> arr)
            {
                this.BuildHeap(arr);
                // Each pass moves the maximum at index 0 to position i and shrinks the heap, so
                // records end up in ascending CompareTo order.
                for (int i = arr.Length - 1; i >= 0; i--)
                {
                    this.Swap(arr, 0, i);
                    this.heapSize = this.heapSize - 1;
                    this.Heapify(arr, 0);
                }
            }
        }


    }
}
