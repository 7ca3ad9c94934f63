/*
 * Discovers plugin folders and zip archives, decides which plugin DLL in each one may load, and
 * creates one instance of the first concrete class that implements the requested interface. A
 * folder is described by PluginInfo.json, which gives an entry DLL and a target version that is
 * checked against the allowed version list. In strict mode with a DLL whitelist, a folder without
 * usable info can still yield a whitelisted DLL. LoadPlugins loads every subfolder directly.
 * LoadPluginsWithCheckForDuplicates first collects candidates from folders and extracted zips and
 * keeps only the highest file version per DLL name. Each DLL is loaded into its own
 * PluginLoadContext, that context is tagged with the plugin's id, and UnzipArchivedPlugins keeps
 * an unzip folder in step with a folder of zips using an MD5 stamp.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Loader;

using System.Diagnostics;

using BeldeVel.Core.NETFramework.Helpers;
using BeldeVel.Core.NETStandard.Logging;

using NLog;

using System.Text.Json;

namespace BeldeVel.Core.NETCore.Helpers;

public class PluginFrameworkHelpers {
    private static readonly ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();
    /// <summary>
    /// Resolver over the entry assembly's dependency list, shared by every PluginLoadContext, so
    /// assemblies the host can resolve are loaded from the host's path rather than from each
    /// plugin's copy.
    /// </summary>
    private static readonly AssemblyDependencyResolver _executingAssemblyResolver = new AssemblyDependencyResolver(Assembly.GetEntryAssembly().Location);

    /// <summary>
    /// Candidate found by the duplicate-checking loader: the DLL file name is the grouping key, and
    /// DllVersion, parsed from the file version, picks the winner.
    /// </summary>
    private class PluginToLoadModel {
        public PluginToLoadModel(
            string dllName,
            string dllPath,
            Version dllVersion) {
            DllName = dllName;
            DllPath = dllPath;
            DllVersion = dllVersion;
        }

        public string DllName { get; }
        public string DllPath { get; }
        public Version DllVersion { get; }
    }

    public static string[] GetDefaultTargetVersionNumbers(string currentVersionNumber) {
        Version version = Assembly.GetExecutingAssembly().GetName().Version;
        string[] ret = new[] { $"{version.Major}.{version.Minor}" };
        if (version.ToString() == "1.0.0.0")
        {
            ret = new[] { currentVersionNumber };
        }

        return ret;
    }

    /// <summary>
    /// Loads at most one plugin per immediate subfolder of aPath, with no duplicate check between
    /// folders; a missing aPath yields an empty list rather than an error.
    /// </summary>
    public static ICollection<T> LoadPlugins<T>(string aPath, Func<T, string> getPluginId, ICollection<string> allowedVersionNumbers, bool strictMode, IDictionary<string, string> pluginDllVersionWhitelist = null) where T : class {
        List<T> ret = new List<T>();
        if (!Directory.Exists(aPath))
        {
            return ret;
        }

        // Descending order of the full folder paths also fixes the order of the returned list; a
        // failure in one folder is logged and the remaining folders still load.
        foreach (string directory in Directory.GetDirectories(aPath).OrderByDescending(c => c).ToArray()) // order descending makes newer versions easier to find
        {
            try
            {
                T p = LoadPlugIn<T>(directory, getPluginId, allowedVersionNumbers, strictMode, pluginDllVersionWhitelist);

                if (p != null)
                {
                    ret.Add(p);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "{E6FBEBF2-5D4F-479B-80C7-E765AA21CB51}", $"Error loading custom plugins of type {typeof(T)} in directory {aPath}");
            }
        }

        return ret;
    }

    /// <summary>
    /// Collects candidates from each distinct plugin directory (its subfolders plus its .zip files,
    /// each extracted to a fresh folder under tempDirectoryForZippedPlugins), then loads one plugin
    /// per DLL file name, choosing the highest file version when several folders ship the same
    /// name.
    /// </summary>
    public static ICollection<T> LoadPluginsWithCheckForDuplicates<T>(IEnumerable<string> pluginDirectories, string tempDirectoryForZippedPlugins, Func<T, string> getPluginId, ICollection<string> allowedVersionNumbers, bool strictMode, IDictionary<string, string> pluginDllVersionWhitelist = null) where T : class {
        List<T> plugins = new List<T>();
        List<PluginToLoadModel> pluginsToLoad = new List<PluginToLoadModel>();
        foreach (string pluginDirectory in pluginDirectories.Distinct())
        {
            _logger.DebugExt("{C22166E6-52A7-4624-9804-AB34EDC9A1D4}", "Loading plugins from " + pluginDirectory);
            if (!Directory.Exists(pluginDirectory))
            {
                _logger.DebugExt("{95E899F6-1EDA-4708-9AC0-A496CEC2BC21}", "Could not find plugin directory: " + pluginDirectory);
                continue;
            }

            // Subfolders are not loaded yet; they only become candidates, so duplicates can be
            // compared across all directories first.
            foreach (string directory in Directory.GetDirectories(pluginDirectory))
            {
                PluginToLoadModel pluginToLoad = GetPluginLoadModel(directory, allowedVersionNumbers, strictMode, pluginDllVersionWhitelist);
                if (pluginToLoad != null)
                {
                    pluginsToLoad.Add(pluginToLoad);
                }
            }

            foreach (string zippedPlugin in Directory.GetFiles(pluginDirectory))
            {
                // The extension match ignores case, so Plugin.ZIP is accepted too.
                if (Path.GetExtension(zippedPlugin).ToLowerInvariant() != ".zip")
                {
                    continue;
                }

                // A new GUID folder per archive keeps two zips with the same name from different
                // plugin directories from extracting over each other, and an extraction failure
                // only skips that archive.
                string dirForExtraction = Guid.NewGuid().ToString();
                string directory = Path.Combine(tempDirectoryForZippedPlugins, dirForExtraction);
                try
                {
                    ZipFile.ExtractToDirectory(zippedPlugin, directory);
                }
                catch (Exception ex)
                {
                    _logger.Debug(ex, "{BF3B5D29-71BB-4EF7-A117-EE17FF8F8E49}", "Error extracting " + zippedPlugin + " to " + directory);
                    continue;
                }

                PluginToLoadModel pluginToLoad = GetPluginLoadModel(directory, allowedVersionNumbers, strictMode, pluginDllVersionWhitelist);
                if (pluginToLoad != null)
                {
                    pluginsToLoad.Add(pluginToLoad);
                }
            }
        }

        if (pluginsToLoad.Count == 0)
        {
            _logger.DebugExt("{1C9B3A77-BF04-4F89-9A1C-1FCBFB17B5A4}", "No plugins found to load.");
            return plugins;
        }

        string pluginsMessage = "Found plugins: " + Environment.NewLine + string.Join(Environment.NewLine, pluginsToLoad.OrderBy(x => x.DllName).Select(x => $"{x.DllName} {x.DllVersion} {x.DllPath}"));
        _logger.DebugExt("{0B2575B0-AF73-41F0-954B-E127F8E26B1D}", pluginsMessage);

        // Grouping is by file name only, so Foo.dll from different folders compete even when their
        // PluginInfo.json files differ.
        foreach (IGrouping<string, PluginToLoadModel> pluginGroup in pluginsToLoad.GroupBy(x => x.DllName).ToList())
        {
            string dllPath;
            if (pluginGroup.Count() > 1)
            {
                PluginToLoadModel highestVersionPlugin = pluginGroup.OrderByDescending(x => x.DllVersion).First();
                _logger.DebugExt("{9E2FD437-1C0A-40AF-9D27-2E72C087F18B}", $"Multiple plugins found with name {highestVersionPlugin.DllName}.  Loading v{highestVersionPlugin.DllVersion} from {highestVersionPlugin.DllPath}");
                dllPath = highestVersionPlugin.DllPath;
            }
            else
            {
                dllPath = pluginGroup.Single().DllPath;
            }

            try
            {
                // The directory passed is the chosen DLL's own folder; a null result means no
                // concrete type implementing T was found, which is logged at debug level and not
                // treated as an error.
                T plugin = LoadPluginFromDll<T>(Path.GetDirectoryName(dllPath), dllPath, getPluginId);
                if (plugin == null)
                {
                    _logger.DebugExt("{DFC8FF23-1C2C-4EAB-BD0E-ED48AB940929}", "No plugin loaded from " + dllPath);
                    continue;
                }

                plugins.Add(plugin);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "{07AF2C73-645A-4EDA-A3FD-4FC5B2CC41AD}", "Error loading plugin from " + dllPath);
            }
        }

        return plugins;
    }

    /// <summary>
    /// Builds a candidate without loading anything: it returns null unless PluginInfo.json names an
    /// existing EntryDll whose target version is allowed and whose file version parses. Without
    /// readable info, only strict mode with a whitelist falls back to TryGetWhitelistedDll;
    /// otherwise the folder is skipped.
    /// </summary>
    static PluginToLoadModel GetPluginLoadModel(string directory, ICollection<string> allowedVersionNumbers, bool strictMode, IDictionary<string, string> pluginDllVersionWhitelist) {
        if (!Directory.Exists(directory))
        {
            return null;
        }

        string pluginInfoFile = Path.Combine(directory, "PluginInfo.json");
        PluginInfoModel pluginInfo = null;
        if (!File.Exists(pluginInfoFile))
        {
            _logger.DebugExt("{C637E43E-818F-4F57-B26A-58213F006E07}", "No PluginInfo.json file found in " + directory);
            if (!strictMode || pluginDllVersionWhitelist == null)
            {
                return null;
            }

            if (TryGetWhitelistedDll(directory, pluginDllVersionWhitelist, out string whitelistedDllPath, out Version whitelistedDllVersion))
            {
                return new PluginToLoadModel(Path.GetFileName(whitelistedDllPath), whitelistedDllPath, whitelistedDllVersion);
            }

            return null;
        }

        try
        {
            // System.Text.Json matches property names case-sensitively by default, so the keys
            // must be spelled EntryDll and TargetVersionNumber exactly.
            pluginInfo = JsonSerializer.Deserialize<PluginInfoModel>(File.ReadAllText(pluginInfoFile));
        }
        catch (Exception ex)
        {
            _logger.Debug(ex, "{20911687-60E9-486B-ABE0-E311D0AED24D}", "Error loading " + pluginInfoFile);
            if (!strictMode || pluginDllVersionWhitelist == null)
            {
                return null;
            }

            if (TryGetWhitelistedDll(directory, pluginDllVersionWhitelist, out string whitelistedDllPath, out Version whitelistedDllVersion))
            {
                return new PluginToLoadModel(Path.GetFileName(whitelistedDllPath), whitelistedDllPath, whitelistedDllVersion);
            }

            return null;
        }

        // Unlike LoadPlugIn, a missing EntryDll rejects the folder here instead of scanning every
        // DLL.
        if (string.IsNullOrEmpty(pluginInfo.EntryDll))
        {
            _logger.DebugExt("{7339BA95-47E0-4D53-B437-77DA5767D5E4}", "No EntryDll defined in " + pluginInfoFile + ".");
            return null;
        }

        if (!IsVersionAllowedToLoad(pluginInfo.TargetVersionNumber, allowedVersionNumbers, strictMode))
        {
            _logger.DebugExt("{8E07E367-A816-4E3E-87C1-B2FD8C94000B}", $"Plugin {pluginInfo.EntryDll} defined in {pluginInfoFile} has a {nameof(PluginInfoModel.TargetVersionNumber)} that is not allowed to load (\"{pluginInfo.TargetVersionNumber}\" is not in [{string.Join(',', allowedVersionNumbers.Select(x => "\"" + x + "\""))}]).");
            return null;
        }

        string dllPath = Path.Combine(directory, pluginInfo.EntryDll);
        if (!File.Exists(dllPath))
        {
            _logger.DebugExt("{68B7E00A-E125-429F-8EB6-8B958FC0638A}", $"EntryDll defined in {pluginInfoFile} file could not be found: {pluginInfo.EntryDll}.");
            return null;
        }

        // The file version resource, not the assembly version, decides which duplicate wins; a DLL
        // without one, or with text that Version cannot parse, is skipped.
        string dllVersion = FileVersionInfo.GetVersionInfo(dllPath).FileVersion;
        if (dllVersion == null || !Version.TryParse(dllVersion, out Version dllVersionNumber))
        {
            _logger.DebugExt("{C7D87FD8-32A2-4CC7-94A9-BFCCD1A8CDC8}", "Could not get version info for " + dllPath);
            return null;
        }

        return new PluginToLoadModel(Path.GetFileName(dllPath), dllPath, dllVersionNumber);
    }

    /// <summary>
    /// Rules in order: a null or empty allowed list admits everything, "*" admits against any list,
    /// a missing target is admitted only outside strict mode, and otherwise the target must be
    /// contained in the list. E.g. with a plain list ["3.2"], "3.2" passes while "3.2.0" and "3.1"
    /// fail.
    /// </summary>
    static bool IsVersionAllowedToLoad(string versionNumber, ICollection<string> allowedVersionNumbers, bool strictMode) {
        if (allowedVersionNumbers == null || !allowedVersionNumbers.Any())
        {
            return true;
        }

        if (versionNumber == "*")
        {
            return true;
        }

        if (string.IsNullOrEmpty(versionNumber))
        {
            return !strictMode;
        }

        return allowedVersionNumbers.Contains(versionNumber);
    }

    /// <summary>
    /// Returns the first DLL in the folder whose file name is a whitelist key and whose parsed file
    /// version matches that key's value, or any version when the value is "*". File name lookup
    /// follows the dictionary's own comparer.
    /// </summary>
    static bool TryGetWhitelistedDll(string directory, IDictionary<string, string> pluginDllVersionWhitelist, out string dllPath, out Version dllVersion) {
        dllPath = null;
        dllVersion = null;

        foreach (string file in Directory.GetFiles(directory, "*.dll"))
        {
            string fileName = Path.GetFileName(file);
            if (!pluginDllVersionWhitelist.TryGetValue(fileName, out string allowedVersion))
            {
                continue;
            }

            string dllVersionNumber = FileVersionInfo.GetVersionInfo(file).FileVersion;
            if (dllVersionNumber == null)
            {
                continue;
            }

            if (!Version.TryParse(dllVersionNumber, out Version dllVersionParsed))
            {
                continue;
            }

            if (allowedVersion != "*" && !string.Equals(dllVersionParsed.ToString(), allowedVersion, StringComparison.OrdinalIgnoreCase))
            {
                continue;
            }

            dllPath = file;
            dllVersion = dllVersionParsed;
            return true;
        }

        return false;
    }

    /// <summary>
    /// Loads one plugin from a folder directly. When the info file is missing, unreadable or has no
    /// TargetVersionNumber, strict mode with a whitelist restricts loading to the whitelisted DLL.
    /// Otherwise the version check runs, and either the EntryDll or every DLL in the folder is
    /// tried.
    /// </summary>
    static T LoadPlugIn<T>(string aDirectory, Func<T, string> getPluginId, ICollection<string> allowedVersionNumbers, bool strictMode, IDictionary<string, string> pluginDllVersionWhitelist) where T : class {
        if (!Directory.Exists(aDirectory))
        {
            return null;
        }

        string pluginInfoFile = Path.Combine(aDirectory, "PluginInfo.json");
        PluginInfoModel pluginInfo = null;
        if (File.Exists(pluginInfoFile))
        {
            try
            {
                pluginInfo = JsonSerializer.Deserialize<PluginInfoModel>(File.ReadAllText(pluginInfoFile));
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "{3C9500FD-E4CB-46F6-BD2E-199E1BC574E4}", "Error loading PluginInfo.json");
                // A corrupt info file is treated like a missing one, so the folder can still load
                // through the whitelist or through the all-DLL scan.
                pluginInfo = null;
            }
        }

        // This branch returns in every case, so a strict whitelist setup never falls through to
        // the all-DLL scan for a folder that lacks a target version.
        if (pluginInfo?.TargetVersionNumber == null && strictMode && pluginDllVersionWhitelist != null)
        {
            if (TryGetWhitelistedDll(aDirectory, pluginDllVersionWhitelist, out string whitelistedDllPath, out Version _))
            {
                return LoadPluginFromDll<T>(aDirectory, new[] { whitelistedDllPath }, getPluginId);
            }

            return null;
        }

        // A null target reaches this check only when strict mode or the whitelist is off; it is
        // then rejected in strict mode unless the allowed list is null or empty.
        if (!IsVersionAllowedToLoad(pluginInfo?.TargetVersionNumber, allowedVersionNumbers, strictMode))
        {
            // allowedVersionNumbers is non-empty here, since a null or empty list passes the check
            // above.
            _logger.DebugExt("{DABD4763-3191-481D-8D0D-4FDF913F45B8}", $"Plugin {pluginInfo?.EntryDll} defined in {pluginInfoFile} has a {nameof(PluginInfoModel.TargetVersionNumber)} that is not allowed to load (\"{pluginInfo?.TargetVersionNumber}\" is not in [{string.Join(',', allowedVersionNumbers.Select(x => "\"" + x + "\""))}].");
            return null;
        }

        string[] dllsToLoad;
        if (pluginInfo != null && !string.IsNullOrEmpty(pluginInfo.EntryDll))
        {
            dllsToLoad = new[] { Path.Combine(aDirectory, pluginInfo.EntryDll) };
        }
        else
        {
            // Without an EntryDll, every DLL in the folder is a candidate, and the first one
            // containing a matching type wins.
            dllsToLoad = Directory.GetFiles(aDirectory, "*.dll");
        }

        return LoadPluginFromDll<T>(aDirectory, dllsToLoad, getPluginId);
    }

    static T LoadPluginFromDll<T>(string directory, string dllFileName, Func<T, string> getPluginId) where T : class {
        return LoadPluginFromDll<T>(directory, new[] { dllFileName }, getPluginId);
    }

    /// <summary>
    /// Loads each file into its own PluginLoadContext, so two DLLs with the same assembly name can
    /// coexist, then instantiates the first concrete implementer of T found in file order. Files
    /// that fail to load are ignored, and null is returned when no type matches.
    /// </summary>
    static T LoadPluginFromDll<T>(string directory, IEnumerable<string> dllFileNames, Func<T, string> getPluginId) where T : class {
        List<(Assembly, PluginLoadContext)> assemblies = new List<(Assembly, PluginLoadContext)>();
        foreach (string dllFileName in dllFileNames)
        {
            try
            {
                PluginLoadContext loadContext = new PluginLoadContext(dllFileName, _executingAssemblyResolver);
                // Loading by simple name goes through PluginLoadContext.Load, which asks the
                // host's resolver first, so if the host can resolve an assembly with that name,
                // the host's copy is used instead of this file.
                Assembly assembly = loadContext.LoadFromAssemblyName(new AssemblyName(Path.GetFileNameWithoutExtension(dllFileName)));
                assemblies.Add((assembly, loadContext)); // this should allow us to find the type we're looking for in a DLL that might have the same name as another DLL in the folder
            }
            catch (Exception)
            {
                // assume this is ok. only one DLL should have the type we're searching for
            }
        }

        Type type = GetPluginType<T>(directory, assemblies);
        if (type == null)
        {
            return null;
        }

        // Needs a public parameterless constructor. The id that the caller derives from the new
        // instance is stored on the load context that owns the type's assembly.
        T p = (T)Activator.CreateInstance(type);
        ((PluginLoadContext)AssemblyLoadContext.GetLoadContext(type.Assembly)).PluginId = getPluginId(p);
        return p;
    }

    /// <summary>
    /// Matches by interface full name rather than by type identity, so an implementer still counts
    /// when its interface was loaded in another context; since GetInterface searches only
    /// interfaces, T must be an interface for anything to match. Errors in one assembly, such as a
    /// failing GetTypes, skip just that assembly.
    /// </summary>
    static Type GetPluginType<T>(string directory, List<(Assembly, PluginLoadContext)> assemblies) {
        Type pluginType = typeof(T);
        try
        {
            foreach ((Assembly, PluginLoadContext) assembly in assemblies)
            {
                try
                {
                    if (assembly.Item1 != null)
                    {
                        foreach (Type type in assembly.Item1.GetTypes())
                        {
                            if (!type.IsInterface && !type.IsAbstract && type.GetInterface(pluginType.FullName) != null)
                            {
                                return type;
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    // not a problem - continue
                }
            }
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "{D29F8933-E4FF-49C0-ABE2-9593BAD58D03}", $"Error loading assemblies for custom plugins of type {typeof(T)} in directory {directory}");
            // Loader exceptions carry the individual type load failures, so each is logged before
            // the exception is rethrown to the caller.
            if (ex is ReflectionTypeLoadException)
            {
                foreach (Exception item in (ex as ReflectionTypeLoadException).LoaderExceptions)
                {
                    _logger.Error(item, "{F2BBB383-065D-47A6-9BAB-A7F587FC3EBB}", "Loader Exception.");
                }
            }

            throw;
        }

        return null;
    }

    /// <summary>
    /// Keeps aDirectoryToUnzipTo in step with the zip files: each archive Foo.zip is extracted to a
    /// Foo folder stamped with the archive's MD5 in ZipHash.txt, re-extracted only when that stamp
    /// is missing or differs, and folders without a matching zip are deleted. Errors are logged,
    /// not thrown.
    /// </summary>
    public static void UnzipArchivedPlugins(string aDirectoryForZippedPlugins, string aDirectoryToUnzipTo) {
        try
        {
            foreach (string zippedPluginFile in Directory.GetFiles(aDirectoryForZippedPlugins, "*.zip", SearchOption.TopDirectoryOnly))
            {
                string md5 = Md5FileSync.GetMd5HashOfFile(zippedPluginFile);
                string dirName = Path.GetFileNameWithoutExtension(zippedPluginFile); // all unncessary extensions removed already!
                string unzipDir = Path.Combine(aDirectoryToUnzipTo, dirName);
                string zipHashFile = Path.Combine(unzipDir, "ZipHash.txt"); // may not exist for new files!

                if (Directory.Exists(unzipDir))
                {
                    // hmm.  directory exists for previously-unzipped stuff.  see if the md5 of the zip matches!
                    if (File.Exists(zipHashFile))
                    {
                        // A matching hash means the folder already holds this archive's contents,
                        // so nothing is extracted.
                        if (File.ReadAllText(zipHashFile) != md5)
                        {
                            try
                            {
                                // The old folder is deleted first because ExtractToDirectory
                                // without the overwrite flag throws when a target file already
                                // exists.
                                Directory.Delete(unzipDir, true);
                                ZipFile.ExtractToDirectory(zippedPluginFile, unzipDir);
                                // Writing the stamp last means an interrupted extraction leaves no
                                // matching hash, so the next call deletes the folder and extracts
                                // again.
                                File.WriteAllText(zipHashFile, md5);
                            }
                            catch (Exception ex)
                            {
                                _logger.Error(ex, "{3DBFC782-C110-4EA3-A610-212345E8C8CA}", "Error extracting zipped plugin");
                            }
                        }
                    }
                    else
                    {
                        try
                        {
                            // A folder without a stamp has unknown contents, so it is replaced.
                            Directory.Delete(unzipDir, true);
                            ZipFile.ExtractToDirectory(zippedPluginFile, unzipDir);
                            File.WriteAllText(zipHashFile, md5);
                        }
                        catch (Exception ex)
                        {
                            _logger.Error(ex, "{54209AA8-2509-49B6-ADD8-F11D7E776675}", "Error extracting zipped plugin");
                        }
                    }
                }
                else
                {
                    try
                    {
                        ZipFile.ExtractToDirectory(zippedPluginFile, unzipDir);
                        File.WriteAllText(zipHashFile, md5);
                    }
                    catch (Exception ex)
                    {
                        _logger.Error(ex, "{E0FD3067-26A7-4916-88D6-BE4BB0D5DB8B}", "Error extracting zipped plugin");
                    }
                }
            }

            // This sweep removes every subfolder lacking a same-named zip, including folders this
            // method did not create.
            foreach (string zippedDirectoryToRemove in Directory.GetDirectories(aDirectoryToUnzipTo))
            {
                try
                {
                    if (!File.Exists(Path.Combine(aDirectoryForZippedPlugins, Path.GetFileName(zippedDirectoryToRemove) + ".zip")))
                    {
                        Directory.Delete(zippedDirectoryToRemove, true);
                    }
                }
                catch (Exception ex)
                {
                    _logger.Error(ex, "{88968FC4-5F3D-47A7-B298-FA68C3861CBC}", "Error deleting an old unzipped plugin");
                }
            }
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "{C86BD4A9-6DE6-4A26-A8B3-25BC1FA9C2CC}", "Unhandled error extracting zipped plugins");
        }
    }
}
