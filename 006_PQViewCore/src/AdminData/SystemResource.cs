using PQView.Core.Data;

namespace PQView.Core.AdminData
{
}
