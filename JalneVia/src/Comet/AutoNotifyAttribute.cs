using System;

namespace Comet
{
    /// <summary>
    /// Automatically generates a bindable property for the given field. The naming convention for the field
    /// is to prefix the field with underscore (_) and use a lower-cased name. The properties will be generated
    /// as that part after the underscore with a capitalized first letter. (e.g. "_backgroundColor" field generates "BackgroundColor" property).
    /// If an explicit name is wanted, pass the "PropertyName" in the attribute.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, Inherited = false, AllowMultiple = false)]
    internal sealed class AutoNotifyAttribute : Attribute
    {
        public AutoNotifyAttribute()
        {
        }

        public string PropertyName { get; set; }
    }
}
