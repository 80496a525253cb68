/*
 * A serializable list of TrendReport items under an empty namespace.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Namespace = "", Name = "TrendReports")]
    public class TrendReports : List<TrendReport>
    {
    }
}
