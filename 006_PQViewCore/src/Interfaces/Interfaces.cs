using System.Drawing;
using PQView.Core.Config;

namespace PQView.Core.Interfaces
{
    // Implement this interface for your component to display in PQWebSite
    public interface IPQViewWebComponent : IPQViewComponent
    {
        // Name of the menu this component will be displayed under.  Null will be the top level menu
        string TopLevelMenuName { get; }
        // Menu Display Name.    Null will not create the link
        string MenuName { get; }
        // Where in the tree to place this component
        int? MenuRank { get; }
        // function in JavaScript that is the placeholder in the catalog that will initialize your UI
        string ViewName { get; }
    };

    // Implement this interface for your component to display in PQInsight or PQView
    public interface IPQViewUIComponent : IPQViewComponent
    {
        // Name of the tab below the menu where this component is launched from
        string Tab { get; }
        // Name of the group that contains this component
        string Group { get; }
        // Rank for display in the group
        int Rank { get; }
        // Icon that is displayed in the ribbon bar
        Bitmap DisplayIcon { get; }
        // Allow multiple windows of the component
        bool MultipleWindowsAllowed { get; }

    };

    // Implement this interface to produce a component in the Catalog, but will not show up on the UI
    public interface IPQViewComponent
    {
        /// <summary>
        /// Identifies the component in the catalog.
        /// </summary>
        string ComponentName { get; }
        string Description { get; }
        string DisplayName { get;  }
        string Author { get; }
        string Version { get; }
        /// <summary>
        /// Read-only; LicenseDetails supplies the data the license is described by.
        /// </summary>
        bool IsLicensed { get;  }
        // Licensing Details is a JSON Object serialized to formated XML
        // keys:  
        // sites: integer that contains the allowed number of sites on a license
        // enddatestamp: string "YYYY-MM-DD".  If not set will be indefinate
        // evalmessage: if set to a value, will display the message
        // resellerwebsite: Hyperlink for www address
        // resellername:  Link display name
        // qrcodestr: Alternate data for creation QR code...Otherwise will use the link
        string LicenseDetails { get; set; }
    };

    // Implement this interface to show up in the PQViewService adminstration UI configuration area
    public interface IPQViewConfigDefinitionProvider
    {
        /// <summary>
        /// Returns configuration definitions shown in the administration configuration area.
        /// </summary>
        ConfigData GetConfigDefinitions();
    };
}
