/*
 * Adds SimpleInjector helpers that bulk-register every concrete type deriving from a base type
 * found in the given assemblies, and later resolve all registered services assignable to a type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using SimpleInjector;

namespace IXMEBEX.Edge.Engine.Helpers
{
    public static class SimpleInjectorExtensions
    {
        public static void RegisterAll<T>(this Container container, Assembly[] assembly, Lifestyle lifestyle)
        {
            RegisterAll(container, typeof(T), assembly, lifestyle);
        }

        public static void RegisterAll(this Container container, Type baseType, Assembly[] assembly, Lifestyle lifestyle)
        {
            // Composite implementations are excluded. Each found type is registered as its own
            // service type, not under baseType, which is why GetAllDerivedInstances filters by
            // assignability.
            foreach (var type in container.GetTypesToRegister(baseType, assembly, new TypesToRegisterOptions { IncludeComposites = false }))
            {
                container.Register(type, type, lifestyle);
            }
        }

        public static IEnumerable<T> GetAllDerivedInstances<T>(this Container container)
        {
            // Verify runs eagerly when this method is called. Instances are created only when the
            // returned sequence is enumerated, and again on each enumeration.
            container.Verify();

            var baseType = typeof(T);

            return from producer in container.GetRootRegistrations()
                   where baseType.IsAssignableFrom(producer.ServiceType)
                   select (T)producer.GetInstance();
        }
    }
}
