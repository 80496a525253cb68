/*
 * Discovers, licenses and registers plugin components, creates instances of them, and tracks the
 * UI objects opened for them. LoadPlugins builds the allowed signing-key lists, registers the core
 * assembly's own components, then each add-in DLL in the program folder that passes signature and
 * key checks. Every concrete component type is instantiated once for its name, license and UI
 * metadata, and licensed ones are kept as descriptors in a static list. Later calls query that
 * list by type or name, return clones, and create fresh instances with Activator.
 */
using PQView.Core;
using PQView.Core.Interfaces;
using PQView.Core.Logger;
using PQView.Core.Properties;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;

namespace PQView.Core
{
    public class ComponentManager
    {
        private static bool m_Initalized = false;
        private static List<string> m_ExtensionAssemblies = null;

        /// <summary>
        /// Lowercase hex keys accepted for fully trusted signatures. While this is null, every key
        /// check fails.
        /// </summary>
        private static List<string> m_AcceptablePublicKeys = null;
        /// <summary>
        /// Keys accepted when the signature is intact but not fully trusted.
        /// </summary>
        private static List<string> m_AcceptableDebugPublicKeys = null;


        /// <summary>
        /// Registry of loaded descriptors; null until loading begins.
        /// </summary>
        private static List<ComponentDescriptor> m_Components = null;
        /// <summary>
        /// Replace collapses a doubled separator when CommonAppData already ends with a backslash.
        /// </summary>
        public static string ExtensionAssemblyListFile
        {
            get {
                return (Folders.CommonAppData + "\\ExtensionLibraries.xml").Replace("\\\\", "\\");
            }
        }

        /// <summary>
        /// A missing file or a null result leaves an empty list. A read or parse error is logged
        /// and leaves the previous value in place, which may be null.
        /// </summary>
        public static void LoadExtensionAssembliesList()
        {
            try
            {
                if (File.Exists(ExtensionAssemblyListFile))
                {
                    using (MemoryStream ms = new MemoryStream(File.ReadAllBytes(ExtensionAssemblyListFile)))
                    {
                        m_ExtensionAssemblies =
                            (List<String>)Serialization.DeserializeStream(ms, typeof(List<String>));
                        ms.Close();
                    }
                }
                if (m_ExtensionAssemblies == null)
                { m_ExtensionAssemblies = new List<string>(); }
            }
            catch (Exception ex)
            {
                Log.Error("LoadExtensionAssembliesList", ex.Message);
            }
        }
        /// <summary>
        /// Returns the loaded assembly only when it passes the key check for its trust level,
        /// otherwise null. A relative or nonexistent path is re-based on the entry assembly's
        /// folder, e.g. "a.dll" becomes "&lt;entry folder&gt;\a.dll". InitPublicKeys must run
        /// first, because with null key lists nothing loads.
        /// </summary>
        public static System.Reflection.Assembly LoadAndVerifyAssembly(string assemblyFile)
        {
            try
            {
                if (!Path.IsPathRooted(assemblyFile) || !File.Exists(assemblyFile))
                {
                    assemblyFile = (Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)+"\\" + assemblyFile).Replace("\\\\","\\");
                }
                if (File.Exists(assemblyFile))
                {
                    bool assemblyOk = false;

                    // A fully trusted signature must carry a release key. Anything else, such as
                    // an untrusted root or an expired certificate, is checked against the debug
                    // list, and VerifyPublicKey still requires an intact signature there.
                    if (AssemblyVerificator.VerifyTrustedSignature(assemblyFile))
                    {
                        if (AssemblyVerificator.VerifyPublicKey(assemblyFile, m_AcceptablePublicKeys))
                        { assemblyOk = true; }
                    }
                    else
                    {
                        
                        if (AssemblyVerificator.VerifyPublicKey(assemblyFile, m_AcceptableDebugPublicKeys))
                        { assemblyOk = true; }
                    }

                    if (assemblyOk)
                    {
                        // Loading happens only after the checks above succeed.
                        return System.Reflection.Assembly.LoadFrom(assemblyFile);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("LoadAndVerifyAssembly", ex.Message);

            }
            return null;
        }



        /// <summary>
        /// Registers each licensed, concrete component type found in the assembly. Each candidate
        /// is instantiated once for its metadata and then disposed, and only the descriptor is
        /// kept. An error in one type is logged and the loop continues with the next.
        /// </summary>
        private static void LoadComponentsFromAssembly(System.Reflection.Assembly pluginDll)
        {
            try
            {

                Type[] myTypes = null;

                try
                {
                    if (pluginDll == null)
                    {
                        Log.Debug("ComponentManager.LoadComponents", "No Valid assembly specified!");
                        return;
                    }
                    Log.Debug("ComponentManager.LoadComponents", "Loading addins from: " + pluginDll.Location);
                    if (LoadingProgress != null)
                    {
                        LoadingProgress("Loading Add-ons: " + pluginDll.Location);

                    }

                    // GetTypes can throw when some types fail to load; the error is logged here.
                    myTypes = pluginDll.GetTypes();
                }
                catch (Exception ex)
                {
                    Log.Error("LoadComponentsFromAssembly", ex.Message);
                }
                if (m_Components == null)
                { m_Components = new List<ComponentDescriptor>(); }
                foreach (Type plPae in myTypes)
                {
                    // GetInterface by simple name matches an interface of that name in any
                    // namespace.
                    if (plPae.GetInterface("IPQViewComponent") != null)
                    {
                        if (!plPae.IsAbstract)
                        {
                            try
                            {
                                if (m_Components.Where(x => x.Type.FullName==plPae.FullName).Count() > 0)
                                { continue; }// alredy added
                                // A class skipped here is never picked up later, because
                                // LoadPlugins runs only once.
                                if (!LoadUIComponents & (plPae.GetInterface("IPQViewUIComponent") != null))
                                { continue; } // skip UI components
                                if (LoadViewOnlyUIComponents & (plPae.GetInterface("IPQViewEditorUIComponent") != null))
                                { continue; } // skip editor UI components

                                // Requires a public parameterless constructor.
                                IPQViewComponent plg = (IPQViewComponent)pluginDll.CreateInstance(plPae.FullName, false);
                                
                                // A different class that reuses a registered component name is
                                // ignored, so the first registration wins.
                                if (m_Components.Find(x => x.Name == plg.ComponentName)!=null)
                                { continue;} // alredy added



                                if (LoadingProgress != null)
                                { LoadingProgress("Registering component: " + plg.ComponentName); }

                                //Try to decode licence from license repository
                                if (License.ComponentExists(plg.ComponentName))
                                { plg.LicenseDetails = License.ComponentDetails(plg.ComponentName); }

                                // Unlicensed components are logged but never registered, so
                                // queries never return them.
                                if (plg.IsLicensed)
                                {

                                    ComponentDescriptor cd =null;
                                    // UI components get the derived descriptor so the extra UI
                                    // fields have somewhere to go.
                                    if (plPae.GetInterface("IPQViewUIComponent") != null)
                                    {
                                        cd = new UIComponentDescriptor();
                                    }
                                    else
                                    { cd = new ComponentDescriptor(); }
                                
                                    cd.Assembly = pluginDll.Location;
                                    cd.Author = plg.Author;
                                    cd.Name = plg.ComponentName;
                                    cd.DisplayName = plg.DisplayName;
                                    cd.LicenseDetails = plg.LicenseDetails;
                                    cd.FullClassName = plPae.FullName;
                                    cd.Type = plPae;


                                    // The icon is cloned because the instance that owns it is
                                    // disposed just below.
                                    if (plPae.GetInterface("IPQViewUIComponent") != null)
                                    {
                                        ((UIComponentDescriptor)cd).Rank = ((IPQViewUIComponent)plg).Rank;
                                        ((UIComponentDescriptor)cd).ComponentGroup = ((IPQViewUIComponent)plg).Group;
                                        ((UIComponentDescriptor)cd).ComponentTab = ((IPQViewUIComponent)plg).Tab;
                                        ((UIComponentDescriptor)cd).Icon = (Bitmap)((IPQViewUIComponent)plg).DisplayIcon.Clone();
                                    }
                                    
                                    m_Components.Add(cd);

                                    Log.Debug("ComponentManager.LoadComponents", "Addin loaded: " + cd.Name);
                                }
                                else
                                {
                                    Log.Debug("ComponentManager.LoadComponents", "Addin loaded skipped - no license: " + plg.ComponentName);
                                }

                                // The temporary instance is released whether or not it was
                                // registered, and errors from Dispose are ignored.
                                IDisposable dis = (plg as IDisposable);
                                if (dis != null) { try { dis.Dispose(); } catch { } }
                            }
                            catch (Exception ex)
                            {
                                Log.Error("LoadComponentsFromAssembly", ex.Message);
                            }
                        }
                    }

                }

            }
            catch (Exception ex)
            {
                Log.Error("LoadComponentsFromAssembly", ex.Message);
            }
        }
        /// <summary>
        /// Loads a PQView Component from a specific assembly/type
        /// Only use when assembly is well known as trusted an verified like PQViewCore components
        /// </summary>
        public static void LoadComponentsFromAssembly(Type t)
        {
            try
            {
                if (t != null)
                {
                    // Without the key lists, LoadAndVerifyAssembly would reject every file.
                    InitPublicKeys();

                    // The assembly that defines t goes through the same signature and key checks
                    // as add-ins.
                    Assembly asm = LoadAndVerifyAssembly(t.Assembly.Location);
                    if (asm != null)
                    {
                        LoadComponentsFromAssembly(asm);
                    }
                    else
                    { Log.Warning("LoadComponentsFromAssembly<T>", "Invalid/unsigned assembly-components not added."); }
                }
            }
            catch (Exception ex)
            {
                Log.Error("LoadComponentsFromAssembly<T>", ex.Message);
            }
        }
        /// <summary>
        /// Builds both lists on the first call; later calls find a non-null release list and
        /// return. The release list starts with the built-in key and adds the license's extension
        /// keys, while the debug list holds only the license's debug keys. Keys are stored
        /// lowercase to match ExtractPublicKey. A license read failure is swallowed, keeping the
        /// keys gathered so far.
        /// </summary>
        private static void InitPublicKeys()
        {
            if (m_AcceptablePublicKeys == null)
            {
                m_AcceptablePublicKeys = new List<string>();
                m_AcceptablePublicKeys.Add(Resources.PublicPQViewAssemblySigningKey.ToLower());
                try
                {
                    var lice = License.GetLicense()?.ExtensionPublicKeys;

                    if(lice!=null)
                    {

                        foreach(var pk in lice)
                        {
                            // Duplicates are matched ignoring case, so "AB12" and "ab12" are
                            // stored once.
                            if(!m_AcceptablePublicKeys.Contains(pk.ToLower(), StringComparer.OrdinalIgnoreCase))
                            {
                                Log.Debug("ComponentManager.LoadPlugins", "Accepted public key: "+pk.ToLower());
                                m_AcceptablePublicKeys.Add(pk.ToLower());
                            }
                        }
                    }

                   
                       
                    
                }
                catch { }

                m_AcceptableDebugPublicKeys = new List<string>();
                try
                {
                    var dbgl = License.GetLicense()?.DebugExtensionPublicKeys;

                    if (dbgl != null)
                    {

                        foreach (var pk in dbgl)
                        {
                            if (!m_AcceptableDebugPublicKeys.Contains(pk.ToLower()))
                            {
                                Log.Debug("ComponentManager.LoadPlugins", "Accepted debug public key: " + pk.ToLower());
                                m_AcceptableDebugPublicKeys.Add(pk.ToLower());
                            };
                        }
                    }
                }
                catch { }

            }
        }
        /// <summary>
        /// Performs discovery once per process; any later call logs a message and returns.
        /// </summary>
        public static void LoadPlugins()
        {
            try
            {
                Log.Debug("ComponentManager.LoadPlugins", "Addin lookup started");
                if (m_Initalized == true)
                {
                    Log.Debug("ComponentManager.LoadPlugins", "Addin lookup aborted - addins were loaded prior to this call");
                    return;
                }


                if (m_Components == null)
                { m_Components = new List<ComponentDescriptor>(); }

                try
                {
                   

                        InitPublicKeys();
                     

                    Log.Debug("ComponentManager.LoadPlugins", "ExecutingAssembly folder: " + Assembly.GetExecutingAssembly().Location.ToString());
                    Log.Debug("ComponentManager.LoadPlugins", "CallingAssembly folder: " + Assembly.GetCallingAssembly().Location.ToString());
                    Log.Debug("ComponentManager.LoadPlugins", "PQViewCore folder: " + Path.GetDirectoryName(typeof(ComponentManager).Assembly.Location.ToString()));
                    Log.Debug("ComponentManager.LoadPlugins", "AppDomain.BaseDir folder: " + AppDomain.CurrentDomain.BaseDirectory);

                    // CodeBase is a file URI. UriBuilder plus unescaping turns it into a plain
                    // path, e.g. %20 back into a space, before the folder is taken.
                    UriBuilder uri = new UriBuilder(Assembly.GetExecutingAssembly().CodeBase);
                    string path = Uri.UnescapeDataString(uri.Path);
                    Log.Debug("ComponentManager.LoadPlugins", "GetExecutingAssembly().CodeBase folder: " + Path.GetDirectoryName(path));

                    string sDir = Path.GetDirectoryName(path);

                    // Core components register before any add-in, so the core wins on a name
                    // clash.
                    LoadComponentsFromAssembly(typeof(ComponentManager));

                    // Only DLLs whose name contains pqviewaddin are scanned. Each file is verified
                    // on its own, so one rejected file does not stop the others.
                    string[] files = Directory.GetFiles(sDir, "*pqviewaddin*.dll");
                    if (files != null && files.Length > 0)
                    {
                        Log.Debug("ComponentManager.LoadPlugins", "Starting addin loading from " + files.Length.ToString() + " detected extension libraries in " + sDir);

                        foreach (string assembly in files)
                        {

                            Assembly pluginDll = LoadAndVerifyAssembly(assembly);
                            if (pluginDll != null)
                            {
                                LoadComponentsFromAssembly(pluginDll);
                            }
                        }
                    }
                    else
                    {
                        Log.Debug("ComponentManager.LoadPlugins", "No extension libraries detected  in " + sDir);
                    }
                }
                catch
                {

                }

                // This is set even after a partial failure, so a failed load is not retried.
                m_Initalized = true;


            }
            catch
            {
            }
        }

        public static Action LoadingStarted;
        /// <summary>
        /// Receives the path or component name currently being loaded; null means no listener.
        /// </summary>
        public static Action<string> LoadingProgress;

        public static Action LoadingCompleted;



        /// <summary>
        /// These flags are read only while assemblies are scanned, so they must be set before
        /// LoadPlugins. Both default to false, which skips UI components.
        /// </summary>
        public static bool LoadUIComponents = false;
        public static bool LoadViewOnlyUIComponents = false;

        /// <summary>
        /// Maps a component instance to its UI object. Keys use the component's Equals and
        /// GetHashCode, which is reference identity unless overridden.
        /// </summary>
        private static Dictionary<IPQViewComponent, object> OpenedWindows = new Dictionary<IPQViewComponent, object>();

        /// <summary>
        /// Returns clones of registered descriptors: all of them for a null type, otherwise those
        /// whose Type equals, derives from or implements componentType. Before loading the result
        /// is an empty list. If the scan throws partway, the items gathered so far are returned.
        /// </summary>
        public static List<ComponentDescriptor> GetComponentsByType(Type componentType = null)
        {
            List<ComponentDescriptor> outPut = new List<ComponentDescriptor>();
            try
            {
                if (m_Components == null)
                { return outPut; } // empty

                bool userlicensed = License.UserLicenseRequred;

                foreach (ComponentDescriptor lg in m_Components)
                {
                    if (componentType == null)
                    {
                        outPut.Add((ComponentDescriptor)lg.Clone());                      
                        
                    }
                    else
                    {
                        if (lg.Type != null)
                        {
                            if (componentType.IsAssignableFrom(lg.Type))
                            {
                                outPut.Add((ComponentDescriptor)lg.Clone());
                            }
                        }
                    }
                }
            }
            catch { }
            return outPut;

        }

        /// <summary>
        /// Returns a fresh instance of the first matching descriptor, or null when nothing matches.
        /// </summary>
        public static IPQViewComponent CreateComponentInstance(Type componentType, string componentName)
        {
            List<ComponentDescriptor> components = ComponentManager.GetComponentsByType(componentType);
            if (components != null)
            {

                // Name matches ignoring case ("Viewer" equals "viewer"); FullClassName must match
                // exactly.
                ComponentDescriptor descriptor = components.Where(x => x.Name.ToLower() == componentName.ToLower() || x.FullClassName == componentName).FirstOrDefault();
                if (descriptor != null)
                {
                    return ComponentManager.CreateComponentInstance(descriptor);
                }
                else
                {
                    Log.Debug("ComponentManager.CreateComponentInstance", "Invalid component: '" + componentName + "'");
                }
            }
            return null;
        }

        /// <summary>
        /// Creates an instance of a type from a specified full type name.
        /// </summary>
        /// <typeparam name="T">The type to which the created type must be assignable.</typeparam>
        /// <param name="typeName">The full type name of the type that is to be created.</param>
        /// <returns>The newly created object or null if the type cannot be resolved from the specified names or if T is not assignable from the new type.</returns>
        public static T CreateInstance<T>(string typeName)
            where T : class
        {
            string tString = "";
            try
            {
                tString = typeof(T).ToString();

                Log.Debug("ComponentManager.CreateInstance<" + tString + ">", "Creating instance: '" + typeName + "'");
                //// ...load from current assembly first
                Type type = Type.GetType(typeName, false);
                // Without an assembly name, Type.GetType searches only this assembly and the core
                // library, so add-in classes are resolved through the registry instead. If loading
                // never ran, m_Components is null and the lookup throws; the catch then returns
                // null.
                if (type == null)
                {
                    ComponentDescriptor cm = m_Components.Where(x => x.FullClassName == typeName).FirstOrDefault();
                    if (cm != null)
                    {
                        type = cm.Type;
                    }
                }

                if (type != null)
                {
                    // A resolved type that is not assignable to T gives null rather than an
                    // exception.
                    if (typeof(T).IsAssignableFrom(type))
                    { return (T)Activator.CreateInstance(type); }
                }
            }
            catch (Exception ex)
            {
                Log.Error("ComponentManager.CreateInstance<" + tString + ">", "Error creating instance of '" + typeName + "': " + ex.ToString());
            }
            return default(T);

        }

        /// <summary>
        /// Uses the public parameterless constructor. A null descriptor, a null Type or a throwing
        /// constructor each yield null with a logged error.
        /// </summary>
        public static IPQViewComponent CreateComponentInstance(ComponentDescriptor componentDescriptor)
        {
            if (componentDescriptor == null)
            {
                Log.Error("ComponentManager.CreateComponentInstance", "Invalid component descriptor!");
                return null;
            }
            try
            {
                return (IPQViewComponent)System.Activator.CreateInstance(componentDescriptor.Type);
            }
            catch (Exception ex)
            {
                if (componentDescriptor.FullClassName != null)
                {
                    Log.Error("ComponentManager.CreateComponentInstance", "Error creating  '" + componentDescriptor.FullClassName + "' component instance: " + ex.Message);
                }
                else { Log.Error("ComponentManager.CreateComponentInstance", "Error creating  '' component instance: " + ex.Message); }
                return null;
            }
        }

       
        /// <summary>
        /// A second call for the same component replaces the earlier UI object.
        /// </summary>
        public static void RegisterComponentUI(IPQViewComponent oCtl, object fFrm)
        {
            OpenedWindows[oCtl] = fFrm;
        }
        /// <summary>
        /// With no match, FirstOrDefault yields a default pair whose Key is null, so null is
        /// returned. A match that is not a UI component fails the cast, and the catch also returns
        /// null.
        /// </summary>
        public static object GetExistingComponentUI(string componentName)
        {
            try
            {
                IPQViewUIComponent existing = (IPQViewUIComponent)OpenedWindows.Where(x => x.Key.ComponentName == componentName).FirstOrDefault().Key;
                if (existing != null)
                {
                    return OpenedWindows[existing];
                }

            }
            catch
            {
            }
            return null;
        }
        public static object GetComponentUI(IPQViewComponent component)
        {
            try
            {
                if (OpenedWindows.ContainsKey(component))
                {
                    return OpenedWindows[component];
                }
            }
            catch
            {
            }
            return null;

        }
        /// <summary>
        /// The stored UI object of the first component with this name is treated as a sequence of
        /// UI components and copied into a new list. No match, or an object that is not such a
        /// sequence, returns null.
        /// </summary>
        public static List<IPQViewUIComponent> GetComponentUIs(string componentName)
        {
            try
            {
                IEnumerable<IPQViewUIComponent>  existing =  (IEnumerable<IPQViewUIComponent>)OpenedWindows.Where(x => x.Key.ComponentName == componentName).FirstOrDefault().Value;
                if (existing != null)
                {


                  return new List<IPQViewUIComponent>(existing);
                }

            }
            catch
            {
            }
            return null;
        }
        /// <summary>
        /// Disposes the component even when it was never registered; exceptions from Dispose are
        /// swallowed.
        /// </summary>
        public static void UnregisterComponentUI(IPQViewComponent oCtl) {
            if (OpenedWindows.ContainsKey(oCtl))
            {
                OpenedWindows.Remove(oCtl);
            }

            try
            {
                IDisposable disposable = (oCtl as IDisposable);
                if (disposable != null)
                {
                    disposable.Dispose();
                }
            }
            catch {

            }
        }



    }


}
