using System;
using System.Data.Objects;

namespace ModelContextTests
{
    /// <summary>
    /// Mono's System.Data.Entity carries none of the XML schemas (System.Data.Resources.*.xsd) it
    /// validates CSDL, SSDL and MSL against; EntityFramework 6 holds the same files under the same
    /// resource names. A failed resource lookup raises AppDomain.ResourceResolve, so the lookup is
    /// answered from EntityFramework's assembly. Under .NET Framework the lookup never fails and this
    /// handler is never asked.
    /// </summary>
    internal static class SchemaResources
    {
        private static readonly object sync = new object();
        private static bool hooked;

        public static void Hook()
        {
            lock (sync)
            {
                if (hooked) return;
                var entity = typeof(ObjectContext).Assembly;
                var schemas = typeof(System.Data.Entity.DbContext).Assembly;
                AppDomain.CurrentDomain.ResourceResolve += (sender, e) =>
                    e.RequestingAssembly == entity && e.Name.StartsWith("System.Data.Resources.") && e.Name.EndsWith(".xsd")
                        ? schemas : null;
                hooked = true;
            }
        }
    }
}
