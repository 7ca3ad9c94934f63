/*
 * Isolates one plugin DLL in its own assembly load context while sharing the host's assemblies.
 * Load first asks the host's resolver, so shared contracts come from the host; otherwise the
 * plugin's own dependency resolver supplies a path. Unresolved names fall through to the runtime's
 * default context and then to the Resolving handler.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.Loader;

namespace BeldeVel.Core.NETCore.Helpers;

//this worked better for .NET Framework plugins -
//https://stackoverflow.com/questions/50235407/loading-a-net-assembly-in-net-core-compiled-against-net-framework5/51684782#51684782

public class PluginLoadContext : AssemblyLoadContext {
    /// <summary>
    /// Built from the plugin's own path, so the plugin's dependency list decides which plugin-local
    /// managed and native files are found.
    /// </summary>
    private readonly AssemblyDependencyResolver _resolver;
    private readonly AssemblyDependencyResolver _executingAssemblyResolver;
    
    /// <summary>
    /// Assigned by the helper once the plugin instance exists.
    /// </summary>
    public string PluginId { get; set; }

    public PluginLoadContext(
        string pluginPath,
        AssemblyDependencyResolver executingAssemblyResolver) {
        _resolver = new AssemblyDependencyResolver(pluginPath);
        _executingAssemblyResolver = executingAssemblyResolver;
        this.Resolving += PluginLoadContext_Resolving;
    }

    /// <summary>
    /// Last resort after Load and the default context fail: returns any assembly already loaded in
    /// the process with the same simple name, whatever its version.
    /// </summary>
    private Assembly PluginLoadContext_Resolving(AssemblyLoadContext context, AssemblyName assemblyName) {
        //this is something that helps for .NET Framwork plugins
        return AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(x => x.GetName().Name == assemblyName.Name);
    }

    protected override Assembly Load(AssemblyName assemblyName) {
        // Host-resolvable assemblies are loaded by name through the app domain rather than from
        // the plugin folder, so plugin and host see the same types, such as the plugin interface.
        string assemblyPath = _executingAssemblyResolver.ResolveAssemblyToPath(assemblyName);
        if (assemblyPath != null)
        {
            return AppDomain.CurrentDomain.Load(AssemblyName.GetAssemblyName(assemblyPath));
        }

        assemblyPath = _resolver.ResolveAssemblyToPath(assemblyName);
        if (assemblyPath != null)
        {
            return LoadFromAssemblyPath(assemblyPath);
        }


        // Null lets the runtime try the default context and then the Resolving event.
        return null;
    }

    protected override IntPtr LoadUnmanagedDll(string unmanagedDllName) {
        string libraryPath = _resolver.ResolveUnmanagedDllToPath(unmanagedDllName);
        if (libraryPath != null)
        {
            return LoadUnmanagedDllFromPath(libraryPath);
        }

        // IntPtr.Zero lets the runtime fall back to its default native library probing.
        return IntPtr.Zero;
    }
}
