using System;
using System.Reflection;

namespace SimpleCoversheet.Controls.Utils
{
    /// <summary>Finds a type among the loaded assemblies by its name (a saved element name).</summary>
    public sealed class CTypeLocator
    {
        private static readonly CTypeLocator s_instance = new CTypeLocator();

        private CTypeLocator()
        {
        }

        public static CTypeLocator GetInstance()
        {
            return s_instance;
        }

        /// <summary>
        /// The type whose full name, or else whose short name, is typeName; searched in
        /// assemblyName when it is given, otherwise in every loaded assembly. Null if none.
        /// </summary>
        public Type GetTypeFromLoadedAssembly(string typeName, string assemblyName)
        {
            if (string.IsNullOrEmpty(typeName))
                return null;
            Type byShortName = null;
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (!string.IsNullOrEmpty(assemblyName) && assembly.GetName().Name != assemblyName)
                    continue;
                Type t = assembly.GetType(typeName, false);
                if (t != null)
                    return t;
                if (byShortName == null && !assembly.IsDynamic)
                {
                    Type[] types;
                    try { types = assembly.GetTypes(); }
                    catch (ReflectionTypeLoadException ex) { types = ex.Types; }
                    foreach (Type candidate in types)
                    {
                        if (candidate != null && candidate.Name == typeName && candidate.IsPublic)
                        {
                            byShortName = candidate;
                            break;
                        }
                    }
                }
            }
            return byShortName;
        }
    }
}
