// Stand-in for the DeepEqual library (namespace DeepEqual.Syntax), which NuGet does not serve.
// Holds only the member the project calls: the IsDeepEqual extension, a recursive structural
// comparison of simple values, dictionaries (by key), other collections (in order) and objects
// (public instance properties and fields, matched by name).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace DeepEqual.Syntax
{
    public static class ObjectExtensions
    {
        public static bool IsDeepEqual(this object actual, object expected)
            => new Comparer().Equal(actual, expected);

        private sealed class Comparer
        {
            private readonly HashSet<(object, object)> _inProgress = new HashSet<(object, object)>(new PairComparer());

            public bool Equal(object a, object b)
            {
                if (ReferenceEquals(a, b)) return true;
                if (a == null || b == null) return false;

                bool simpleA = IsSimple(a.GetType()), simpleB = IsSimple(b.GetType());
                if (simpleA || simpleB)
                {
                    if (!(simpleA && simpleB)) return false;
                    if (IsNumber(a) && IsNumber(b) && a.GetType() != b.GetType())
                        return Convert.ToDecimal(a) == Convert.ToDecimal(b);
                    return a.Equals(b);
                }

                // Guards against cycles: a pair already being compared counts as equal here
                if (!a.GetType().IsValueType && !_inProgress.Add((a, b))) return true;
                try
                {
                    if (a is IDictionary da && b is IDictionary db)
                        return da.Count == db.Count && da.Keys.Cast<object>().All(k => db.Contains(k) && Equal(da[k], db[k]));
                    if (a is IDictionary || b is IDictionary) return false;

                    if (a is IEnumerable ea && b is IEnumerable eb)
                    {
                        var la = ea.Cast<object>().ToList();
                        var lb = eb.Cast<object>().ToList();
                        return la.Count == lb.Count && la.Zip(lb, Equal).All(x => x);
                    }
                    if (a is IEnumerable || b is IEnumerable) return false;

                    var ma = Members(a.GetType());
                    var mb = Members(b.GetType());
                    if (ma.Count != mb.Count || ma.Keys.Any(k => !mb.ContainsKey(k))) return false;
                    return ma.All(m => Equal(Read(m.Value, a), Read(mb[m.Key], b)));
                }
                finally
                {
                    if (!a.GetType().IsValueType) _inProgress.Remove((a, b));
                }
            }

            private static bool IsSimple(Type t)
                => t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal) || t == typeof(DateTime)
                   || t == typeof(DateTimeOffset) || t == typeof(TimeSpan) || t == typeof(Guid) || t == typeof(Uri)
                   || t == typeof(System.Net.IPAddress) || t == typeof(Version) || typeof(Type).IsAssignableFrom(t)
                   || (t.IsValueType && typeof(IEquatable<>).MakeGenericType(t).IsAssignableFrom(t));

            private static bool IsNumber(object o)
                => o is byte || o is sbyte || o is short || o is ushort || o is int || o is uint || o is long
                   || o is ulong || o is float || o is double || o is decimal;

            private static Dictionary<string, MemberInfo> Members(Type t)
            {
                var result = new Dictionary<string, MemberInfo>();
                foreach (var p in t.GetProperties(BindingFlags.Public | BindingFlags.Instance))
                    if (p.CanRead && p.GetIndexParameters().Length == 0) result[p.Name] = p;
                foreach (var f in t.GetFields(BindingFlags.Public | BindingFlags.Instance))
                    result[f.Name] = f;
                return result;
            }

            private static object Read(MemberInfo member, object target)
            {
                try
                {
                    return member is PropertyInfo p ? p.GetValue(target) : ((FieldInfo)member).GetValue(target);
                }
                catch (TargetInvocationException e)
                {
                    return e.InnerException?.GetType(); // a throwing getter compares by the exception's type
                }
            }
        }

        private sealed class PairComparer : IEqualityComparer<(object, object)>
        {
            public bool Equals((object, object) x, (object, object) y) => ReferenceEquals(x.Item1, y.Item1) && ReferenceEquals(x.Item2, y.Item2);
            public int GetHashCode((object, object) p) => RuntimeHelpers.GetHashCode(p.Item1) * 31 + RuntimeHelpers.GetHashCode(p.Item2);
        }
    }
}
