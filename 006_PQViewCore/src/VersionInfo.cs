using System.Reflection;
using System.Runtime.InteropServices;

[assembly: ComVisible(false)]
[assembly: AssemblyVersion("4.18.7865.19652")]
[assembly: AssemblyFileVersion("4.18.7865.19652")]
[assembly: AssemblyInformationalVersion("Semantic =  4.18.7865.19652;   AssemblyChangeset = 4.18 Build 12478 [d6c60de21]   Source = PQDIF Manager (.NET 4.7.2) [9/4/2023 9:34:48 AM]   Built at = build01.example [9/4/2023 1:20:44 PM]")]
