using System;
using System.Reflection;

namespace lantavel.SELNOZO.Access.UnifiedApp.Providers
{
    /// <summary>
    /// Provides info from the assembly info file.
    /// </summary>
    public class AssemblyInfoProvider
    {
        /// <summary>
        /// Gets the version string from Assembly Info.
        /// </summary>
        /// <returns>string: The version string.</returns>
        public string GetVersion()
        {
            return Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        /// <summary>
        /// Gets the copyright string from Assembly Info.
        /// </summary>
        /// <returns>string: The copyright.</returns>
        public string GetCopyright()
        {
            return (GetAttribute<AssemblyCopyrightAttribute>() as AssemblyCopyrightAttribute).Copyright;
        }

        /// <summary>
        /// Gets the product name.
        /// </summary>
        /// <returns></returns>
        public string GetProductName()
        {
            return (GetAttribute<AssemblyProductAttribute>() as AssemblyProductAttribute).Product;
        }

        /// <summary>
        /// Gets the assembly info attribute.
        /// </summary>
        /// <typeparam name="T">The type of the attribute.</typeparam>
        /// <returns><see cref="Attribute"/></returns>
        private Attribute GetAttribute<T>()
        {
            var assembly = Assembly.GetExecutingAssembly();
            var attributeType = typeof(T);
            // Inherit set to false: only attributes declared on this assembly itself are read.
            return Attribute.GetCustomAttribute(assembly, attributeType, false);
        }
    }
}
