// Stands in for the Java bindings (Java.Lang, Java.Interop): the base object of every bound type.
using System;

namespace Java.Lang
{
    public interface ICharSequence { }

    public class Object : IDisposable
    {
        public Object() { }

        // A string passed where a Java object is expected (View.SetTag) becomes a Java string.
        public static implicit operator Object(string value) => value == null ? null : new String(value);

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing) { }
    }

    public sealed class String : Object, ICharSequence
    {
        readonly string value;
        public String(string value) { this.value = value; }
        public override string ToString() => value;
    }
}

namespace Java.Interop
{
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class ExportAttribute : Attribute { }
}
