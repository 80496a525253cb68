' Enumerations shared by the data layer for chart kinds, aggregation functions and units, recorded
' data formats, and the tables that property queries target. Most members carry explicit numbers,
' so reordering them leaves their values unchanged.
Namespace Data
    Public Enum ChartType As Integer
        TrendChart = 0
        ''' <summary>
        ''' The cross-tab family uses 110 to 113, so members are not listed in numeric order; sort
        ''' or compare by value, not by declaration position.
        ''' </summary>
        CrossTab = 110
        CrossTabByDay = 111
        CrossTabByWeek = 112
        CrossTabByYear = 113
        StackedChart = 10
        MultiAxesChart = 20
        OverlappingMultiAxes = 30
        BarChart = 40
        PieChart = 50
        ScatterPlot = 60
        BarAndLineChart = 70
    End Enum

    ''' <summary>
    ''' Aggregration Functions that can be asked from the connection (the actual implementation is done in PQDM)
    ''' </summary>
    Public Enum AggregationFunction As Integer
        None = 0
        Min = 1001
        Avg = 1002
        Max = 1003
        MinAvgMax = 1004
        RMS = 1005
        StDev = 1006
        Sum = 1007
        Count = 1008

        ''' <summary>
        ''' These codes all lie below 1000, apart from the 1001 to 1008 block above, so the numeric
        ''' range alone separates the two groups.
        ''' </summary>
        CP005 = 5
        CP01 = 10
        CP05 = 50
        CP25 = 250
        CP50 = 500
        CP75 = 750
        CP95 = 950
        CP99 = 990
        CP995 = 995
        Percentile = 996
        Interpolation = 997
    End Enum

    Public Enum AggregationUnits
        ''' <summary>
        ''' The values rise with the span of time from Second (1) to Year (8), and All (9) comes
        ''' last.
        ''' </summary>
        None = 0
        Second = 1
        Minute = 2
        Hour = 3
        Day = 4
        Week = 5
        Month = 6
        Quarter = 7
        Year = 8
        All = 9
    End Enum

    ''' <summary>
    ''' The kinds of recorded data listed in PQView3Connection.SupportedFormats.
    ''' </summary>
    Public Enum DataFormat
        None = 0
        ''' <summary>
        ''' From here the values are implicit (1 to 8), so inserting a member would renumber every
        ''' member after it.
        ''' </summary>
        List_Of_Cycle_RMS
        List_Of_50_10_Cycle_RMS
        Event_Triggered_Waveform
        Continuous_Waveform
        CBEMA_1
        CBEMA_2
        CBEMA_3
        ITIC_Spreadsheet
    End Enum

    <Serializable()>
    Public Enum TableProperty
        TablePropertyDatabase = 0
        TablePropertySource = 1
        TablePropertyChannel = 2
        TablePropertySite = 3
        TablePropertyEvent = 4
    End Enum
End Namespace
