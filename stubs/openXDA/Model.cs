// Stand-in for the openXDA client model (not served by any registry here): the members that
// 007's DataExportEngine and 001's DataLoaderClient use, as JSON shapes for the data-loader API.
using System.Collections.Generic;

namespace openXDA.Model
{
    public class Meter
    {
        public int ID { get; set; }
    }

    /// <summary>A stored file; the program only asks whether there is one.</summary>
    public class DataFile
    {
    }
}

namespace openXDA.Model.DataLoader
{
    public class MeterDescriptor
    {
        public string AssetKey { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public string Make { get; set; }
        public string Model { get; set; }
        public string TimeZone { get; set; }
        public LocationDescriptor Location { get; set; }
        public List<BusDescriptor> Buses { get; set; }
    }

    public class LocationDescriptor
    {
        public string LocationKey { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    public class BusDescriptor
    {
        public string AssetKey { get; set; }
        public string AssetName { get; set; }
        public double VoltageKV { get; set; }
    }

    public class FileGroupDescriptor
    {
        public int MeterID { get; set; }
        public List<DataFileDescriptor> DataFiles { get; set; }
    }

    public class DataFileDescriptor
    {
        public string FilePath { get; set; }
        public byte[] FileData { get; set; }
    }
}
