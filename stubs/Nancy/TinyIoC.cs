// Stand-in for Nancy 1.x: TinyIoCContainer, a small container of registered instances that builds
// concrete types by their greediest constructor whose parameters it can resolve.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Nancy.TinyIoc
{
    public class TinyIoCResolutionException : Exception
    {
        public TinyIoCResolutionException(Type type, Exception inner = null)
            : base("Unable to resolve type: " + type.FullName, inner) { }
    }

    public sealed class TinyIoCContainer : IDisposable
    {
        private readonly Dictionary<Type, Func<object>> _registrations = new Dictionary<Type, Func<object>>();
        private readonly object _lock = new object();

        public void Register<RegisterType>(RegisterType instance) where RegisterType : class
            => Register(typeof(RegisterType), instance);

        internal void Register(Type registerType, object instance)
        {
            lock (_lock) _registrations[registerType] = () => instance;
        }

        private bool TryResolve(Type type, HashSet<Type> building, out object result)
        {
            Func<object> factory;
            lock (_lock) _registrations.TryGetValue(type, out factory);
            if (factory != null) { result = factory(); return true; }

            if (type == typeof(TinyIoCContainer)) { result = this; return true; }

            // IEnumerable<T>: every registered instance assignable to T
            if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(IEnumerable<>))
            {
                var element = type.GetGenericArguments()[0];
                List<Func<object>> all;
                lock (_lock) all = _registrations.Where(r => element.IsAssignableFrom(r.Key)).Select(r => r.Value).ToList();
                var array = Array.CreateInstance(element, all.Count);
                for (int i = 0; i < all.Count; i++) array.SetValue(all[i](), i);
                result = array;
                return true;
            }

            if (type.IsAbstract || type.IsInterface || type.IsPrimitive || type == typeof(string) || type.IsValueType
                || typeof(Delegate).IsAssignableFrom(type) || building.Contains(type))
            {
                result = null;
                return false;
            }

            try { result = Construct(type, building); return true; }
            catch (TinyIoCResolutionException) { result = null; return false; }
        }

        internal object Construct(Type type, HashSet<Type> building)
        {
            building = new HashSet<Type>(building) { type };
            foreach (var ctor in type.GetConstructors(BindingFlags.Public | BindingFlags.Instance).OrderByDescending(c => c.GetParameters().Length))
            {
                var parameters = ctor.GetParameters();
                var args = new object[parameters.Length];
                bool ok = true;
                for (int i = 0; i < parameters.Length && ok; i++)
                {
                    if (TryResolve(parameters[i].ParameterType, building, out var value)) args[i] = value;
                    else if (parameters[i].HasDefaultValue) args[i] = parameters[i].DefaultValue;
                    else ok = false;
                }
                if (!ok) continue;
                try { return ctor.Invoke(args); }
                catch (TargetInvocationException ex) { throw new TinyIoCResolutionException(type, ex.InnerException); }
            }
            throw new TinyIoCResolutionException(type);
        }

        public void Dispose()
        {
            lock (_lock) _registrations.Clear();
        }
    }
}
