/*
 * Type converter that shows enum members by their DescriptionAttribute text and turns that text
 * back into the member, falling back to the member name when no description matches. Only string
 * is accepted in either direction.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;

namespace BeldeVel.Core.WinForms.Helpers
{
    public class EnumTypeConverter : EnumConverter
    {
        private Type m_EnumType;
        public EnumTypeConverter(Type type) : base(type)
        {
            m_EnumType = type;
        }
        public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
        {
            return destType == typeof(string);
        }
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType)
        {
            // The value must be a named member, because the field with that name is where the
            // description is read.
            DescriptionAttribute descAttr = (DescriptionAttribute)Attribute.GetCustomAttribute(m_EnumType.GetField(Enum.GetName(m_EnumType, value)), typeof(DescriptionAttribute));
            if (descAttr != null)
            {
                return descAttr.Description;
            }
            else
            {
                return value.ToString();
            }
        }
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type srcType)
        {
            return srcType == typeof(string);
        }
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            // The first member whose description equals the text wins, so duplicate descriptions
            // resolve to the earliest field.
            foreach (FieldInfo fi in m_EnumType.GetFields())
            {
                DescriptionAttribute descAttr = (DescriptionAttribute)Attribute.GetCustomAttribute(fi, typeof(DescriptionAttribute));
                if (descAttr != null && (string)value == descAttr.Description)
                {
                    return Enum.Parse(m_EnumType, fi.Name);
                }
            }
            // Falls back to a case-sensitive name parse, which throws ArgumentException for text
            // that is neither a description nor a name.
            return Enum.Parse(m_EnumType, (string)value);
        }
    }
}
