Namespace Data
    ''' <summary>
    ''' A collection of samples
    ''' </summary>
    Public Interface ISampleCollection
        Inherits System.Collections.Generic.IEnumerable(Of Sample)

        ''' <summary>
        ''' Gets the Sample at a specified position
        ''' </summary>
        ''' <param name="index">The index to retreive the sample from</param>
        ''' <returns>The sample at the specified location</returns>
        ''' <remarks>Homogeneous sample collections may implement
        ''' GetAt/SetAt instead of providing direct access</remarks>
        Default ReadOnly Property Item(ByVal index As Integer) As Sample

        ''' <summary>
        ''' Gets the sample at a specified position
        ''' </summary>
        ''' <returns>The sample at a specified location</returns>
        ''' <remarks>Returns Empty if no sample exists there</remarks>
        Default ReadOnly Property Item(ByVal i As Integer, ByVal j As Integer) As Sample


        ''' <summary>
        ''' Sets a specified value from a one-dimensional array
        ''' </summary>
        Sub SetAt(ByVal i As Integer, ByVal value As Sample)

        ''' <summary>
        ''' Sets a specified value from a two-dimensional array
        ''' </summary>
        Sub SetAt(ByVal i As Integer, ByVal j As Integer, ByVal value As Sample)

        ''' <summary>
        ''' Gets a specified value from a one-dimensional array
        ''' </summary>
        Function GetAt(ByVal i As Integer) As Sample

        ''' <summary>
        ''' Gets a specified value from a two-dimensional array
        ''' </summary>
        Function GetAt(ByVal i As Integer, ByVal j As Integer) As Sample

        ''' <summary>
        ''' Gets the size of a segment for auto-resizing collections
        ''' </summary>
        ''' <remarks>If SegmentSize is 0 or less,
        ''' auto-segmenting is disabled.  Segment size can only be
        ''' changed during the initial collection creation (or whenever
        ''' the collection only contains one segment)</remarks>
        Property SegmentSize As Integer

        ''' <summary>
        ''' Gets the index of the head of a set of segments
        ''' </summary>
        ''' <remarks>index must be Enumerable</remarks>
        Property Head As Integer

        ''' <summary>
        ''' Gets the number of segments in the collection
        ''' </summary>
        Property Segments() As Integer

        ''' <summary>
        ''' Gets or sets how many items are in the collectoin
        ''' </summary>
        ''' <remarks>Number of items that are available via the indexers</remarks>
        Property Length() As Integer

        ''' <summary>
        ''' Gets the number of total list item capacity allowed without resizing
        ''' </summary>
        Property Capacity() As Integer

        ''' <summary>
        ''' Adds a single item to the lists
        ''' </summary>
        Sub Add(ByVal item As Sample)

        ''' <summary>
        ''' Adds the items to the list
        ''' </summary>
        ''' <param name="items">the items to add</param>
        Sub AddRange(ByVal items As System.Collections.Generic.IEnumerable(Of Sample))

        ''' <summary>
        ''' Adds a single segment to the list
        ''' </summary>
        Sub AddSegment()

        ''' <summary>
        ''' Resizes the final segment to a size to attempt to end with
        ''' the requested total capacity
        ''' </summary>
        Sub [ReDim](ByVal capacity As Integer)

        ''' <summary>
        ''' Adds an item to the buffer assuming (without checking) that enough size
        ''' has been preallocated
        ''' </summary>
        ''' <param name="item">The item to add</param>
        Sub QuickAdd(ByVal item As Sample)

        ''' <summary>
        ''' If possible, sorts the list in ascending order (based on timestamp)
        ''' </summary>
        Sub Sort()
    End Interface
End Namespace
