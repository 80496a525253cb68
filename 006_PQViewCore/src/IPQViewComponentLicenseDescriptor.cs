/*
 * Describes a licensable component: names, parent and preference key data, all read-only.
 */
using PQView.Core.Config;
using System.Collections.Generic;

namespace PQView.Core
{
    public interface IPQViewComponentLicenseDescriptor
    {
        string Name { get; }
        string DisplayName { get; }
        string Parent { get; }
        List<KeyData> Preferences { get;  }
    }
}
