/*
 * Converts objects to and from XML with XmlSerializer, working with files, byte arrays or strings.
 * The reading overloads run through two cores: the file reader and Deserialize(Type, byte[], out
 * bool). Both catch parse errors and report them through the success flag. The generic wrappers
 * then return new T() or null in place of a failed result. The writing side has a plain byte form
 * and SerializeEx, which drops the XML declaration and namespace attributes and backs the
 * string-returning SerializeToXML overloads. CloneObject copies an object by writing it and
 * reading it back.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace libTools

{
    public static class CSerializer
    {
        /// <summary>
        /// Shared and mutable: each overload that takes no encoding, or gets null in SerializeEx
        /// and SerializeToXML, reads this field at call time. A UTF8Encoding built with its
        /// parameterless constructor writes no byte-order mark.
        /// </summary>
        public static System.Text.Encoding DefaultEncoding = new UTF8Encoding();

        public static T Deserialize<T>(string file, out bool success) where T : class, new()
        {
            // success stays false on every early return; only a finished deserialization sets it
            // true.
            success = false;
            // A missing file is not treated as an error: the caller gets a fresh default object
            // and success false.
            if (!System.IO.File.Exists(file)) return new T();

            XmlSerializer XmlSerial = new XmlSerializer(typeof(T));
            // The stream is opened before the try, so only failures while reading and
            // deserializing fall into the catch.
            using (FileStream FileStrm = new System.IO.FileStream(file, FileMode.Open, System.IO.FileAccess.Read))
                try
                {
                    using (XmlReader xmlre = XmlReader.Create(FileStrm))
                    {
                        // Any exception from malformed XML or an unexpected root element is caught
                        // and becomes new T() with success false.
                        T obj = XmlSerial.Deserialize(xmlre) as T;
                        success = true;
                        return obj;
                    }
                }
                catch (Exception) { return new T(); }
        }
        /// <summary>
        /// Drops the success flag, so a missing or unreadable file looks the same as a file holding
        /// a default object.
        /// </summary>
        public static T Deserialize<T>(string file) where T : class, new()
        {
            bool success = false;
            return Deserialize<T>(file, out success);
        }
        /// <summary>
        /// FileMode.Create truncates an existing file or creates a new one. value must be non-null,
        /// because its runtime type picks the serializer.
        /// </summary>
        public static void Serialize(string file, object value)
        {
            XmlSerializer XmlSerial = new XmlSerializer(value.GetType());
            using (FileStream FileStrm = new System.IO.FileStream(file, FileMode.Create, FileAccess.Write))
            {
                XmlSerial.Serialize(FileStrm, value);
                // Runs while the stream is still open, before disposal closes the handle.
                CWin32.NativeMethods.FlushFileBuffers(FileStrm.SafeFileHandle);
            }
        }
        public static T Deserialize<T>(byte[] data, out bool success) where T : class, new()
        {
            success = false;

            // A failed parse gives null here, and new T() replaces it below, so this overload
            // never returns null.
            T val = Deserialize(typeof(T), data, out success) as T;
            if (val == null) return new T();
            return val;
        }

        /// <summary>
        /// On failure, builds an instance with the type's parameterless constructor, or returns
        /// null if there is none. For example, bad bytes for such a type give an empty instance
        /// rather than null.
        /// </summary>
        public static object Deserialize(Type type, byte[] data)
        {
            bool success = false;
            object val = Deserialize(type, data, out success);
            if (val != null) return val;

            Type[] InvokeTypes = new Type[0];
            // GetConstructor with an empty type array finds only a public instance constructor
            // that takes no arguments.
            var cons = type.GetConstructor(InvokeTypes);
            if (cons == null) return null;

            return cons.Invoke(InvokeTypes);
        }
        /// <summary>
        /// The byte and string overloads all parse through this method. It returns the object with
        /// success true, or null with success false on any exception while reading.
        /// </summary>
        public static object Deserialize(Type type, byte[] data, out bool success)
        {
            success = false;

            XmlSerializer serial = new XmlSerializer(type);
            // The MemoryStream is built outside the try, so a null array throws to the caller
            // instead of giving null.
            using (MemoryStream memory = new MemoryStream(data))
                try
                {
                    using (XmlReader xmlre = XmlReader.Create(memory))
                    {
                        object obj = serial.Deserialize(xmlre);
                        success = true;
                        return obj;
                    }
                }
                catch (Exception) { return null; }
        }


        public static T Deserialize<T>(byte[] data) where T : class, new()
        {
            bool success = false;
            return Deserialize<T>(data, out success);
        }

        /// <summary>
        /// The overloads differ on failure: those with the out flag return new T(), those without
        /// it return null.
        /// </summary>
        public static T DeserializeFromXML<T>(string xml, out bool success) where T : class, new()
        { return DeserializeFromXML<T>(xml, DefaultEncoding, out success); }
        public static T DeserializeFromXML<T>(string xml) where T : class
        { return DeserializeFromXML<T>(xml, DefaultEncoding); }

        /// <summary>
        /// Returns null on failure: a null xml makes GetBytes throw, which is caught here, and a
        /// parse failure makes the core return null.
        /// </summary>
        public static T DeserializeFromXML<T>(string xml, System.Text.Encoding encoding) where T : class
        {
            byte[] data = null;
            try
            {
                // XmlReader.Create on a stream finds the encoding from a byte-order mark or the
                // XML declaration, so the encoding used here should agree with them.
                data = encoding.GetBytes(xml);
            }
            catch
            {
                return null;
            }

            bool success = false;
            return Deserialize(typeof(T), data, out success) as T;
        }
        /// <summary>
        /// Same steps as above, but a failure at either step gives new T() with success false.
        /// </summary>
        public static T DeserializeFromXML<T>(string xml, System.Text.Encoding encoding, out bool success) where T : class, new()
        {
            byte[] data = null;
            try
            {
                data = encoding.GetBytes(xml);
            }
            catch
            {
                success = false;
                return new T();
            }

            return Deserialize<T>(data, out success);
        }


        /// <summary>
        /// Null selects the branch that writes straight to the stream without a StreamWriter.
        /// </summary>
        public static byte[] Serialize(object value) { return Serialize(value, null); }
        public static byte[] Serialize(object value, System.Text.Encoding encoding)
        {
            XmlSerializer XmlSerial = new XmlSerializer(value.GetType());

            using (MemoryStream MemoryStrm = new MemoryStream())
            {
                // The StreamWriter is disposed before ToArray so its buffer is flushed. This also
                // closes the MemoryStream, but ToArray still works on a closed MemoryStream.
                if (encoding != null)
                    using (StreamWriter writer = new StreamWriter(MemoryStrm, encoding))
                        XmlSerial.Serialize(writer, value);
                else
                    XmlSerial.Serialize(MemoryStrm, value);

                return MemoryStrm.ToArray();
            }
        }

        public static byte[] SerializeEx(object value)
        {
            return SerializeEx(value, DefaultEncoding);
        }
        public static byte[] SerializeEx(object value, System.Text.Encoding encoding)
        {
            return SerializeEx(value, encoding, true);
        }
        /// <summary>
        /// Unlike Serialize, the output has no XML declaration and no xsi or xsd namespace
        /// attributes.
        /// </summary>
        public static byte[] SerializeEx(object value, System.Text.Encoding encoding, bool indent)
        {
            if (encoding == null) encoding = DefaultEncoding;


            XmlSerializer xmlsr = new XmlSerializer(value.GetType());
            XmlWriterSettings xws = new XmlWriterSettings()
            {
                OmitXmlDeclaration = true,
                Indent = indent,
                Encoding = encoding
            };

            XmlSerializerNamespaces xsn = new XmlSerializerNamespaces();
            // Mapping the empty prefix to the empty namespace keeps the serializer from adding its
            // default xmlns:xsi and xmlns:xsd attributes.
            xsn.Add(string.Empty, string.Empty);


            using (MemoryStream ms = new MemoryStream())
            {
                // The XmlWriter is disposed before ToArray so all buffered output reaches the
                // stream.
                using (XmlWriter xw = XmlWriter.Create(ms, xws))
                {
                    xmlsr.Serialize(xw, value, xsn);
                }

                return ms.ToArray();
            }
        }

        /// <summary>
        /// Same as SerializeToXML, but with indent false the output stays on one line.
        /// </summary>
        public static string SerializeToXMLWithoutIdent(object value)
        {
            return SerializeToXML(value, DefaultEncoding, false);
        }

        public static string SerializeToXML(object value)
        {
            return SerializeToXML(value, DefaultEncoding);
        }
        public static string SerializeToXML(object value, System.Text.Encoding encoding)
        { return SerializeToXML(value, encoding, true); }

        /// <summary>
        /// The same encoding turns the bytes back into text. If that encoding writes a byte-order
        /// mark, the mark becomes the first character of the string.
        /// </summary>
        public static string SerializeToXML(object value, System.Text.Encoding encoding, bool indent)
        {
            if (encoding == null) encoding = DefaultEncoding;

            var data = SerializeEx(value, encoding, indent);
            return encoding.GetString(data);
        }

        /// <summary>
        /// Copies by XML round trip, so only members XmlSerializer writes are carried over. A
        /// failed read yields new T(), and a null source throws.
        /// </summary>
        public static T CloneObject<T>(T source) where T : class, new()
        {
            return Deserialize<T>(Serialize(source));
        }



    }
}
