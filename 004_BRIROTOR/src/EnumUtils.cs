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
        /// Returns the member of enum T whose Description equals the text; a member without a
        /// Description matches by its name. Throws ArgumentException when nothing matches.
        /// </summary>
        public static T GetValueFromDescription<T>(string description)
        {
            Type type = typeof(T);
            if (!type.IsEnum)
            {
                throw new InvalidOperationException(type.Name + " is not an enum.");
            }
            foreach (FieldInfo field in type.GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                DescriptionAttribute attribute = Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute)) as DescriptionAttribute;
                if (attribute != null)
                {
                    if (attribute.Description == description)
                    {
                        return (T)field.GetValue(null);
                    }
                }
                else if (field.Name == description)
                {
                    return (T)field.GetValue(null);
                }
            }
            throw new ArgumentException("No " + type.Name + " has the description " + description + ".", "description");
        }
    }
}
