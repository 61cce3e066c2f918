using System;
using System.ComponentModel;
using System.Reflection;

namespace BRIROTOR
{
    /// <summary>
    /// Helpers for enums whose members carry a [Description].
    /// </summary>
    public static class EnumUtils
    {
        /// <summary>
        /// Returns the member of enum T whose Description equals the text. Throws ArgumentException
        /// when nothing matches.
        /// </summary>
        public static T GetValueFromDescription<T>(string description)
        {
            Type type = typeof(T);
            foreach (FieldInfo field in type.GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                DescriptionAttribute attribute = Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute)) as DescriptionAttribute;
                if (attribute != null && attribute.Description == description)
                {
                    return (T)field.GetValue(null);
                }
            }
            throw new ArgumentException("No " + type.Name + " has the description " + description + ".", "description");
        }
    }
}
