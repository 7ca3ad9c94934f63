// Stand-in for System.Runtime.Loader.AssemblyLoadContext (.NET Core), which .NET Framework 4.8
// and Mono lack. There is one AppDomain here, so a context cannot isolate anything: it loads with
// Assembly.LoadFrom, remembers which context loaded which assembly, and answers the AppDomain's
// AssemblyResolve for dependencies of the assemblies it loaded (Load, then the Resolving event).
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace System.Runtime.Loader;

public class AssemblyLoadContext
{
    private static readonly object _lock = new object();
    private static readonly Dictionary<Assembly, AssemblyLoadContext> _contextOfAssembly = new Dictionary<Assembly, AssemblyLoadContext>();
    private static readonly List<AssemblyLoadContext> _contexts = new List<AssemblyLoadContext>();

    [ThreadStatic]
    private static bool _resolving;

    static AssemblyLoadContext()
    {
        AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
    }

    protected AssemblyLoadContext()
    {
        lock (_lock)
        {
            _contexts.Add(this);
        }
    }

    /// <summary>
    /// The context of everything the host loads itself.
    /// </summary>
    public static AssemblyLoadContext Default { get; } = new DefaultAssemblyLoadContext();

    /// <summary>
    /// Called when neither Load nor the default context found an assembly.
    /// </summary>
    public event Func<AssemblyLoadContext, AssemblyName, Assembly> Resolving;

    public static AssemblyLoadContext GetLoadContext(Assembly assembly)
    {
        if (assembly == null)
        {
            throw new ArgumentNullException(nameof(assembly));
        }

        lock (_lock)
        {
            return _contextOfAssembly.TryGetValue(assembly, out AssemblyLoadContext context) ? context : Default;
        }
    }

    protected virtual Assembly Load(AssemblyName assemblyName)
    {
        return null;
    }

    protected virtual IntPtr LoadUnmanagedDll(string unmanagedDllName)
    {
        return IntPtr.Zero;
    }

    /// <summary>
    /// Load first, then the host's own binding, then the Resolving event; throws
    /// FileNotFoundException when none of them gives the assembly.
    /// </summary>
    public Assembly LoadFromAssemblyName(AssemblyName assemblyName)
    {
        if (assemblyName == null)
        {
            throw new ArgumentNullException(nameof(assemblyName));
        }

        Assembly assembly = Resolve(assemblyName);
        if (assembly == null)
        {
            throw new FileNotFoundException("Could not load assembly " + assemblyName.FullName + ".", assemblyName.Name);
        }

        return assembly;
    }

    public Assembly LoadFromAssemblyPath(string assemblyPath)
    {
        if (assemblyPath == null)
        {
            throw new ArgumentNullException(nameof(assemblyPath));
        }

        if (!Path.IsPathRooted(assemblyPath))
        {
            throw new ArgumentException("The path must be absolute.", nameof(assemblyPath));
        }

        Assembly assembly = Assembly.LoadFrom(assemblyPath);
        lock (_lock)
        {
            if (!_contextOfAssembly.ContainsKey(assembly))
            {
                _contextOfAssembly.Add(assembly, this);
            }
        }

        return assembly;
    }

    protected IntPtr LoadUnmanagedDllFromPath(string unmanagedDllPath)
    {
        IntPtr handle = Environment.OSVersion.Platform == PlatformID.Win32NT ? LoadLibrary(unmanagedDllPath) : dlopen(unmanagedDllPath, RTLD_NOW);
        if (handle == IntPtr.Zero)
        {
            throw new DllNotFoundException("Could not load " + unmanagedDllPath + ".");
        }

        return handle;
    }

    private Assembly Resolve(AssemblyName assemblyName)
    {
        Assembly assembly = Load(assemblyName);
        if (assembly != null)
        {
            return assembly;
        }

        if (!_resolving)
        {
            _resolving = true;
            try
            {
                assembly = Assembly.Load(assemblyName);
            }
            catch (Exception)
            {
                assembly = null;
            }
            finally
            {
                _resolving = false;
            }
        }

        if (assembly != null)
        {
            return assembly;
        }

        Func<AssemblyLoadContext, AssemblyName, Assembly> resolving = Resolving;
        if (resolving == null)
        {
            return null;
        }

        foreach (Func<AssemblyLoadContext, AssemblyName, Assembly> handler in resolving.GetInvocationList())
        {
            assembly = handler(this, assemblyName);
            if (assembly != null)
            {
                return assembly;
            }
        }

        return null;
    }

    /// <summary>
    /// A dependency of an assembly that a context loaded is looked up through that context.
    /// </summary>
    private static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
    {
        if (_resolving)
        {
            return null;
        }

        AssemblyLoadContext context = null;
        AssemblyLoadContext[] contexts;
        lock (_lock)
        {
            if (args.RequestingAssembly != null && !_contextOfAssembly.TryGetValue(args.RequestingAssembly, out context))
            {
                return null;
            }

            contexts = _contexts.ToArray();
        }

        if (context != null)
        {
            return context.Resolve(new AssemblyName(args.Name));
        }

        // Without a requesting assembly, each context's own Load is asked in turn.
        foreach (AssemblyLoadContext c in contexts)
        {
            Assembly assembly = c.Load(new AssemblyName(args.Name));
            if (assembly != null)
            {
                return assembly;
            }
        }

        return null;
    }

    private sealed class DefaultAssemblyLoadContext : AssemblyLoadContext
    {
    }

    private const int RTLD_NOW = 2;

    [DllImport("kernel32", CharSet = CharSet.Unicode, SetLastError = true)]
    private static extern IntPtr LoadLibrary(string lpFileName);

    [DllImport("libdl.so.2")]
    private static extern IntPtr dlopen(string fileName, int flags);
}
