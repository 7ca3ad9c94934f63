// Stand-in for System.Runtime.Loader.AssemblyDependencyResolver (.NET Core 3.0+), which .NET
// Framework 4.8 and Mono lack. There is no deps.json here: an assembly or native library resolves
// to a file of that name in the component's own folder.
using System.IO;
using System.Reflection;

namespace System.Runtime.Loader;

public sealed class AssemblyDependencyResolver
{
    private readonly string _directory;

    public AssemblyDependencyResolver(string componentAssemblyPath)
    {
        if (componentAssemblyPath == null)
        {
            throw new ArgumentNullException(nameof(componentAssemblyPath));
        }

        _directory = Path.GetDirectoryName(Path.GetFullPath(componentAssemblyPath));
    }

    /// <summary>
    /// The path of Name.dll (or Name.exe) beside the component, or null when there is none.
    /// </summary>
    public string ResolveAssemblyToPath(AssemblyName assemblyName)
    {
        if (assemblyName == null)
        {
            throw new ArgumentNullException(nameof(assemblyName));
        }

        foreach (string extension in new[] { ".dll", ".exe" })
        {
            string path = Path.Combine(_directory, assemblyName.Name + extension);
            if (File.Exists(path))
            {
                return path;
            }
        }

        return null;
    }

    /// <summary>
    /// The path of the native library beside the component under its own name or the usual
    /// Windows / Linux / macOS file names, or null when there is none.
    /// </summary>
    public string ResolveUnmanagedDllToPath(string unmanagedDllName)
    {
        if (unmanagedDllName == null)
        {
            throw new ArgumentNullException(nameof(unmanagedDllName));
        }

        foreach (string fileName in new[] { unmanagedDllName, unmanagedDllName + ".dll", "lib" + unmanagedDllName + ".so", unmanagedDllName + ".so", "lib" + unmanagedDllName + ".dylib" })
        {
            string path = Path.Combine(_directory, fileName);
            if (File.Exists(path))
            {
                return path;
            }
        }

        return null;
    }
}
