using System.IO;
using System.Reflection;

namespace Evsator.Application.Framework
{
    public static class DynamicLoader
    {
        /// <summary>
        /// Returns the first concrete class that implements T directly, or default(T) when none
        /// does. A bare file name is looked up in the application directory.
        /// </summary>
        public static T Load<T>(string assemblyPath)
        {
// ReSharper disable once RedundantAssignment
            T ret = default(T);
            var assembly = Assembly.LoadFrom(string.IsNullOrEmpty(Path.GetDirectoryName(assemblyPath)) ? Path.Combine(AppFramework.ApplicationDirectory, assemblyPath) : assemblyPath);

            bool found = false;
            foreach (var type in assembly.GetTypes())
            {
                if (type.IsClass && !type.IsAbstract)
                {
                    foreach (var type2 in type.GetInterfaces())
                    {
                        if (type2 == typeof (T))
                        {
                            // The type is created by its full name with its parameterless
                            // constructor. A nested type's name has no namespace prefix that
                            // matches, so CreateInstance returns null for it.
                            ret = (T)assembly.CreateInstance(type.Namespace + "." + type.Name);
                            // This is not an error, because not every assembly has to have this
                            // object
                            found = true;
                            break;
                        }
                    }

                    if (found)
                        break;
                }
            }
            
            return ret;
        }
    }
}
