/*
 * Tests the plug-in helpers against a temporary folder that each test instance creates in its
 * constructor and deletes with all its contents in Dispose. MakePluginFolder emits an assembly
 * with one public IDisposable class, saves it as a dll in a subfolder and writes a PluginInfo.json
 * naming that dll and a target version. LoadPlugins is then pointed at the parent folder with a
 * key selector and a list of accepted versions. The unzip test builds a zip from a content folder
 * and checks the extracted files, the hash file written beside them and the removal of a folder
 * that has no archive.
 */
using System.IO;
using System.IO.Compression;
using System.Reflection;
using System.Reflection.Emit;
using BeldeVel.Core.NETCore.Helpers;
using Xunit;

namespace BeldeVel.Core.NETCore.Tests;

/// <summary>
/// The plug-in contract here is IDisposable: the host and the plug-in share it, as a real plug-in
/// shares the host's contract assembly. The plug-in assembly is written to disk by the test.
/// </summary>
public class PluginFrameworkHelpersTests : IDisposable
{
    /// <summary>
    /// The "N" format gives 32 hex digits with no dashes, so each test instance gets its own folder
    /// and never sees another test's plug-ins.
    /// </summary>
    private readonly string myPluginsFolder = Path.Combine(Path.GetTempPath(), "PluginTests" + Guid.NewGuid().ToString("N"));

    public PluginFrameworkHelpersTests()
    {
        Directory.CreateDirectory(myPluginsFolder);
    }

    public void Dispose()
    {
        Directory.Delete(myPluginsFolder, true);
    }

    /// <summary>
    /// Writes a folder holding PluginInfo.json and an assembly with one public class that
    /// implements IDisposable.
    /// </summary>
    private void MakePluginFolder(string aFolderName, string anAssemblyName, string aTargetVersionNumber)
    {
        string folder = Path.Combine(myPluginsFolder, aFolderName);
        Directory.CreateDirectory(folder);

        // Save access lets the emitted assembly be written to disk, because LoadPlugins reads
        // plug-ins from files in the folder.
        AssemblyBuilder assembly = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName(anAssemblyName), AssemblyBuilderAccess.Save, folder);
        ModuleBuilder module = assembly.DefineDynamicModule(anAssemblyName, anAssemblyName + ".dll");
        // The class is named after the assembly plus ".Plugin", which is the full name the first
        // test expects back.
        TypeBuilder type = module.DefineType(anAssemblyName + ".Plugin", TypeAttributes.Public | TypeAttributes.Class, typeof(object), new[] { typeof(IDisposable) });
        type.DefineDefaultConstructor(MethodAttributes.Public);
        // These flags make a sealed virtual method in a new slot. DefineMethodOverride then maps
        // it to IDisposable.Dispose, and its body is a single return.
        MethodBuilder dispose = type.DefineMethod("Dispose", MethodAttributes.Public | MethodAttributes.Virtual | MethodAttributes.Final | MethodAttributes.HideBySig | MethodAttributes.NewSlot, typeof(void), Type.EmptyTypes);
        dispose.GetILGenerator().Emit(OpCodes.Ret);
        type.DefineMethodOverride(dispose, typeof(IDisposable).GetMethod("Dispose"));
        // CreateType finishes the type, which must happen before the assembly is saved.
        type.CreateType();
        assembly.Save(anAssemblyName + ".dll");

        // The JSON is built by concatenation. For example, ("FirstTestPlugin", "3.7") writes
        // {"EntryDll":"FirstTestPlugin.dll","TargetVersionNumber":"3.7"}.
        File.WriteAllText(Path.Combine(folder, "PluginInfo.json"), "{\"EntryDll\":\"" + anAssemblyName + ".dll\",\"TargetVersionNumber\":\"" + aTargetVersionNumber + "\"}");
    }

    [Fact]
    public void PluginFolderWithPluginInfoLoadsItsEntryDll()
    {
        MakePluginFolder("First", "FirstTestPlugin", "3.7");

        // Plug-ins are keyed by their type's full name, and only plug-ins whose target version is
        // in the array are wanted.
        var plugins = PluginFrameworkHelpers.LoadPlugins<IDisposable>(myPluginsFolder, p => p.GetType().FullName, new[] { "3.7" }, true);

        IDisposable plugin = Assert.Single(plugins);
        Assert.Equal("FirstTestPlugin.Plugin", plugin.GetType().FullName);
    }

    [Fact]
    public void PluginForAnotherVersionIsLeftOutAndAMissingFolderGivesNone()
    {
        MakePluginFolder("Old", "OldTestPlugin", "3.6");

        // "3.6" is not in the accepted list, so the folder's plug-in is left out.
        Assert.Empty(PluginFrameworkHelpers.LoadPlugins<IDisposable>(myPluginsFolder, p => p.GetType().FullName, new[] { "3.7" }, true));
        // A plug-ins folder that does not exist gives an empty result instead of an exception.
        Assert.Empty(PluginFrameworkHelpers.LoadPlugins<IDisposable>(Path.Combine(myPluginsFolder, "Missing"), p => p.GetType().FullName, new[] { "3.7" }, true));
    }

    [Fact]
    public void ArchivedPluginIsUnzippedBesideItsHashAndFoldersWithoutArchiveGo()
    {
        string zipFolder = Path.Combine(myPluginsFolder, "Zipped");
        string unzipFolder = Path.Combine(myPluginsFolder, "Unzipped");
        string content = Path.Combine(myPluginsFolder, "Content");
        Directory.CreateDirectory(zipFolder);
        Directory.CreateDirectory(content);
        // "Removed" has no matching archive in the zip folder, so the unzip step is expected to
        // delete it.
        Directory.CreateDirectory(Path.Combine(unzipFolder, "Removed"));
        File.WriteAllText(Path.Combine(content, "PluginInfo.json"), "{}");
        // The archive name "Timing.zip" decides the extraction folder, "Timing", that the asserts
        // look in.
        ZipFile.CreateFromDirectory(content, Path.Combine(zipFolder, "Timing.zip"));

        PluginFrameworkHelpers.UnzipArchivedPlugins(zipFolder, unzipFolder);

        Assert.Equal("{}", File.ReadAllText(Path.Combine(unzipFolder, "Timing", "PluginInfo.json")));
        Assert.True(File.Exists(Path.Combine(unzipFolder, "Timing", "ZipHash.txt")));
        Assert.False(Directory.Exists(Path.Combine(unzipFolder, "Removed")));
    }
}
