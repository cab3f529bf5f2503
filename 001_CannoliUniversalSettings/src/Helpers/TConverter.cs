using System;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace Cannoli.UniversalSettings.Helpers
{
    public static class TConverter
    {
        /// <summary>
        /// Turns null into an empty string instead of failing.
        /// </summary>
        public static string SafeString(this object i_Value)
        {
            var retValue = String.Empty;
            if (i_Value != null)
            {
                retValue = i_Value.ToString();
            }

            return retValue;
        }

        public static T ChangeType<T>(object i_Value)
        {
            return (T)ChangeType(typeof(T), i_Value);
        }

        public static object ChangeType(Type i_T, object i_Value)
        {
            var converter = TypeDescriptor.GetConverter(i_T);
            // Throws when the converter for T cannot convert from the given value; Get catches
            // this and returns its default.
            return converter.ConvertFrom(i_Value);
        }

        /// <summary>
        /// Lets a custom TypeConverter be attached to T, so ChangeType and Get can read types that
        /// have none by default.
        /// </summary>
        public static void RegisterTypeConverter<T, TC>() where TC : TypeConverter
        {
            TypeDescriptor.AddAttributes(typeof(T), new TypeConverterAttribute(typeof(TC)));
        }

        /// <summary>
        /// The serializer type comes from T, not from the runtime type of the object, so a derived
        /// instance is written as T.
        /// </summary>
        public static XElement ToXElement<T>(this object i_Obj) 
        {
            using (var memoryStream = new MemoryStream())
            {
                using (TextWriter streamWriter = new StreamWriter(memoryStream))
                {
                    var xmlSerializer = new XmlSerializer(typeof(T));
                    xmlSerializer.Serialize(streamWriter, i_Obj);
                    // The stream is read before the writer is disposed; StreamWriter's default
                    // UTF-8 encoding matches the decoding here.
                    return XElement.Parse(Encoding.UTF8.GetString(memoryStream.ToArray()));
                }
            }
        }

        public static T FromXElement<T>(this XElement i_XElement)
        {
            var xmlSerializer = new XmlSerializer(typeof(T));
            return (T)xmlSerializer.Deserialize(i_XElement.CreateReader());
        }
    }
}
