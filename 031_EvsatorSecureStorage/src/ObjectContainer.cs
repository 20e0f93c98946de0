using System.IO;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// Creates and opens secure containers with the key held in a key file (such as keys/main.key).
    /// </summary>
    public static class ObjectContainer
    {
        public static IObjectContainer Create(string containerPath, string keyFilePath, int maxObjects, bool overwrite)
        {
            return SecureContainer.CreateContainer(containerPath, File.ReadAllBytes(keyFilePath), maxObjects, overwrite);
        }

        public static IObjectContainer Open(string containerPath, string keyFilePath)
        {
            return SecureContainer.OpenContainer(containerPath, File.ReadAllBytes(keyFilePath));
        }
    }
}
