// Stand-in for the .NET Framework's regasm.exe (COM registration of an assembly), run by
// Microsoft.NET/Framework*/v4.0.30319/regasm.exe. Usage: regasm <assembly> [/codebase] [/tlb[:file]].
// It writes what regasm writes into this machine's Mono registry (Microsoft.Win32.Registry): for each
// public, creatable, COM-visible class with a Guid attribute, HKCR\CLSID\{guid} (InprocServer32 =
// mscoree.dll with Class, Assembly, RuntimeVersion, ThreadingModel and, with /codebase, CodeBase; ProgId)
// and HKCR\<ProgId>\CLSID. Classes without a Guid attribute are skipped (Mono cannot generate regasm's).
// With /tlb it records the type library file (none is exported: there is no COM here) under
// HKCR\TypeLib\{libid}\<version>\0\win32 (win64 for Framework64's regasm); the libid is the assembly's
// Guid attribute or, likewise, one made from the assembly's name (MD5).
// A missing file or one that is no .NET assembly is refused with regasm's message and exit code 100.
using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

static class RegAsm
{
    static int Main(string[] args)
    {
        string file = null, tlb = null;
        bool codebase = false;
        foreach (string arg in args)
        {
            if (arg.Equals("/codebase", StringComparison.OrdinalIgnoreCase))
                codebase = true;
            else if (arg.StartsWith("/tlb", StringComparison.OrdinalIgnoreCase) && (arg.Length == 4 || arg[4] == ':'))
                tlb = arg.Length > 5 ? arg.Substring(5) : "";
            else if (file != null)
                return Fail("Invalid option or extra argument '" + arg + "'.");
            else
                file = Path.GetFullPath(arg.Replace('\\', '/'));
        }
        if (file == null)
            return Fail("No input file has been specified.");
        if (!File.Exists(file))
            return Fail("Unable to locate input assembly '" + file + "' or one of its dependencies.");
        Assembly assembly;
        try
        {
            assembly = Assembly.LoadFrom(file);
        }
        catch (BadImageFormatException)
        {
            return Fail("Failed to load '" + file + "' because it is not a valid .NET assembly");
        }
        string version = assembly.GetName().Version.ToString();
        var assemblyVisible = (ComVisibleAttribute)Attribute.GetCustomAttribute(assembly, typeof(ComVisibleAttribute));
        int count = 0;
        foreach (Type type in assembly.GetExportedTypes())
        {
            var visible = (ComVisibleAttribute)Attribute.GetCustomAttribute(type, typeof(ComVisibleAttribute), false) ?? assemblyVisible;
            if (!type.IsClass || type.IsAbstract || type.IsGenericTypeDefinition || type.GetConstructor(Type.EmptyTypes) == null
                || (visible != null && !visible.Value) || !Attribute.IsDefined(type, typeof(GuidAttribute), false))
                continue;
            string clsid = "{" + type.GUID.ToString().ToUpperInvariant() + "}", progId = Marshal.GenerateProgIdForType(type);
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(progId))
            {
                key.SetValue("", type.FullName);
                using (RegistryKey sub = key.CreateSubKey("CLSID"))
                    sub.SetValue("", clsid);
            }
            using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(@"CLSID\" + clsid))
            {
                key.SetValue("", type.FullName);
                using (RegistryKey server = key.CreateSubKey("InprocServer32"))
                {
                    server.SetValue("", "mscoree.dll");
                    server.SetValue("ThreadingModel", "Both");
                    Describe(server, type, assembly, codebase);
                    using (RegistryKey sub = server.CreateSubKey(version))
                        Describe(sub, type, assembly, codebase);
                }
                using (RegistryKey sub = key.CreateSubKey("ProgId"))
                    sub.SetValue("", progId);
                key.CreateSubKey(@"Implemented Categories\{62C8FE65-4EBB-45E7-B440-6E39B2CDBF29}").Close();
            }
            count++;
        }
        Console.WriteLine(count > 0 ? "Types registered successfully" : "RegAsm : warning RA0000 : No types were registered");
        if (tlb == null)
            return 0;
        tlb = tlb.Length == 0 ? Path.ChangeExtension(file, ".tlb") : Path.GetFullPath(tlb.Replace('\\', '/'));
        var guid = (GuidAttribute)Attribute.GetCustomAttribute(assembly, typeof(GuidAttribute));
        Guid libid = guid != null ? new Guid(guid.Value) : new Guid(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(assembly.FullName)));
        Version v = assembly.GetName().Version;
        using (RegistryKey key = Registry.ClassesRoot.CreateSubKey(@"TypeLib\{" + libid.ToString().ToUpperInvariant() + @"}\" + v.Major + "." + v.Minor))
        {
            key.SetValue("", assembly.GetName().Name);
            using (RegistryKey sub = key.CreateSubKey(@"0\" + (Environment.GetEnvironmentVariable("REGASM_PLATFORM") ?? "win32")))
                sub.SetValue("", tlb);
        }
        Console.WriteLine("Type library '" + tlb + "' registered (no file is written)");
        return 0;
    }

    static void Describe(RegistryKey key, Type type, Assembly assembly, bool codebase)
    {
        key.SetValue("Class", type.FullName);
        key.SetValue("Assembly", assembly.FullName);
        key.SetValue("RuntimeVersion", assembly.ImageRuntimeVersion);
        if (codebase)
            key.SetValue("CodeBase", assembly.CodeBase);
    }

    static int Fail(string message)
    {
        Console.Error.WriteLine("RegAsm : error RA0000 : " + message);
        return 100;
    }
}
