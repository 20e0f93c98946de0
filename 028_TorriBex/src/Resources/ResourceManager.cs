/*
 * Extends the framework resource manager so file-based resources can be read from files with any
 * extension. The protected constructor runs the base class's non-public constructor on this
 * instance, then stores a dot-prefixed extension. The static factory is the public way to create
 * one. GetResourceFileName swaps the '.resources' suffix the base produces for that extension.
 * Both GetString overloads return a placeholder when isInDesigner is set, and otherwise rethrow.
 */
using System;
using System.Resources;
using System.Reflection;
using System.Globalization;

namespace TorriBex.Resources
{
    /// <summary>
	/// .Net requiere the resource manager name to have '.resources' extention.
	/// This resource manager allows for any filename extension
	/// </summary>
    public class ResourceManager : System.Resources.ResourceManager
    {
        private bool isInDesigner;
        private string fileExtention = ".resx";

        protected ResourceManager(string baseName, string extention, string location, Type usingResourceSet)
        {
            ConstructorInfo constructor = typeof(System.Resources.ResourceManager).GetConstructor(
                BindingFlags.NonPublic | BindingFlags.Instance,
                null,
                new Type[] { typeof(string), typeof(string), typeof(Type) },
                null);
            // Runs the base class's non-public (string, string, Type) constructor on this object,
            // with location as the middle argument.
            constructor.Invoke(this, new object[] { baseName, location, usingResourceSet });

            // For example, "resx" becomes ".resx", while ".resx" is kept as given.
            if (!extention.StartsWith(".")) extention = "." + extention;
            this.fileExtention = extention;
        }

        public static ResourceManager CreateFileBasedResourceManager(
            string baseName, string extension,
            string location, Type usingResourceSet)
        {
            return new ResourceManager(baseName, extension, location, usingResourceSet);
        }

        protected override string GetResourceFileName(CultureInfo culture)
        {
            string file = base.GetResourceFileName(culture);
            // Replaces every occurrence, so with ".resx" the name "Strings.fr.resources" becomes
            // "Strings.fr.resx".
            return file.Replace(".resources", this.fileExtention);
        }

        public string GetDefaultResourceFileName()
        {
            // The invariant culture yields the neutral file name, with no culture segment.
            return this.GetResourceFileName(CultureInfo.InvariantCulture);
        }

        // added to prevent errors caused by restbuilder not generating 
        // resource files correctly.
        public override string GetString(string name)
        {
            try
            {
                return base.GetString(name);
            }
            catch (Exception)
            {
                if (isInDesigner)
                    return "<Localized>";
                throw;
            }
        }

        public override string GetString(string name, CultureInfo culture)
        {
            try
            {
                return base.GetString(name, culture);
            }
            catch (Exception)
            {
                Console.WriteLine("error");
                if (isInDesigner)
                    return "<Localized>";
                throw;
            }
        }    }
}
