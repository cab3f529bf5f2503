using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using Cannoli.UniversalSettings.Helpers;
using Cannoli.UniversalSettings.Interfaces;

namespace Cannoli.UniversalSettings
{
    /// <summary>
    /// Keeps settings as direct children of a single "config" root; every lookup, write and removal
    /// goes through the path "config/&lt;name&gt;".
    /// </summary>
    public class XmlSettingsProvider : ISettingsProvider
    {
        #region Fields

        /// <summary>
        /// Starts as an empty "config" document, so Get, Set and Save work even when Load finds no
        /// file.
        /// </summary>
        private XDocument _document = new XDocument(new XDeclaration("1.0", "UTF-8", "yes"), new XElement("config"));


        #endregion Fields

        #region Properties

        /// <summary>
        /// Collects problems from Load and Save instead of throwing; a successful Save or a
        /// line-by-line load clears it first.
        /// </summary>
        public List<ParseError> ParseErrors { get; } = new List<ParseError>();

        public string Name { get; set; }
        /// <summary>
        /// The default rethrows any load failure, so callers must opt in to recovery.
        /// </summary>
        public LoadSafeties LoadSafety { get; set; } = LoadSafeties.ThrowOnBadXml;

        #endregion Properties
        
        #region Methods

        public ISettingsRepository Repository { get; set; }

        public void Load()
        {
            // A missing file is not an error: the current document, empty or already loaded, is
            // kept.
            if (!File.Exists(Repository.FileName))
                return;

            try
            {
                using (var reader = XmlReader.Create(Repository.FileName, CreateReaderSettings()))
                {
                    _document = XDocument.Load(reader);
                }
            }
            catch (Exception ex)
            {
                // Only a failed read reaches here; the chosen mode decides whether the old
                // document stays (None), the error escapes (ThrowOnBadXml), or a partial document
                // is rebuilt.
                switch (LoadSafety)
                {
                    case LoadSafeties.None:
                        ParseErrors.Add(new ParseError { Exception = ex, Message = ex.Message, Source = Repository.FileName });
                        break;

                    case LoadSafeties.ThrowOnBadXml:
                        throw;
                        
                    case LoadSafeties.SafeLoad:
                        _document = SafeLoadXml(Repository.FileName);
                        break;

                    case LoadSafeties.Validate:
                        // Validate rebuilds line by line first, because duplicate keys can only be
                        // checked on a document that parsed.
                        _document = SafeLoadXml(Repository.FileName);
                        ValidateXml(_document);
                        break;
                }
            }

        }

        /// <summary>
        /// Blocks DTDs and external resolution for both whole-file and per-line parsing, and drops
        /// whitespace nodes.
        /// </summary>
        private static XmlReaderSettings CreateReaderSettings()
        {
            return new XmlReaderSettings
            {
                DtdProcessing = DtdProcessing.Prohibit,
                XmlResolver = null,
                IgnoreWhitespace = true
            };
        }

        /// <summary>
        /// Reports each repeat of a top-level element name as an error without removing it; lookups
        /// by XPath still return only the first match.
        /// </summary>
        private void ValidateXml(XDocument i_Document)
        {
            var list = new List<string>();
            foreach (var xElement in i_Document.Root?.Elements())
            {
                if (list.Contains(xElement.Name.LocalName))
                {
                    ParseErrors.Add(new ParseError
                    {
                        Source = Repository.FileName,
                        Message = $"Duplicate key ({xElement.Name.LocalName}) found in xml"
                    });
                }
                else
                {
                    list.Add(xElement.Name.LocalName);
                }
            }
        }

        public void Save()
        {
            // Creates the target folder so saving to a new location does not fail; a bare file
            // name with no folder part is not handled here.
            if (!Directory.Exists(Path.GetDirectoryName(Repository.FileName)))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Repository.FileName));
            }

            try
            {
                _document.Save(Repository.FileName);
                // Errors are cleared only after the write succeeds, so a failed save leaves
                // earlier load errors in place.
                ParseErrors.Clear();
            }
            catch (Exception exception)
            {
                ParseErrors.Add(new ParseError { Exception = exception, Message = exception.Message, Source = Repository.FileName });
            }
        }

        #region Implementation of ISettingsProvider

        public T Get<T>(string i_ElementName, T i_Default = default(T))
        {
            var retValue = i_Default;
            // Keys are stored and looked up in lower case, so "Width" and "width" name the same
            // setting.
            var lowered = i_ElementName.ToLowerInvariant();
            XElement element = null;
            try
            {
                // The name is joined into an XPath expression as it stands, so it must be a valid
                // element name; otherwise the exception is swallowed and the default is returned.
                element = _document.XPathSelectElement("config/" + lowered);

                if (element == null)
                    retValue = i_Default;
                else if (typeof(T).IsEnum)
                    retValue = (T)Enum.Parse(typeof(T), element.Value);

                else if (typeof(T).Assembly != typeof(object).Assembly)
                {
                    // XmlSerializer expects the element to carry the type name, so it is renamed
                    // for the call and then given back its key.
                    element.Name = typeof(T).Name;
                    retValue = element.FromXElement<T>();
                    element.Name = lowered;
                }
                else
                    retValue = TConverter.ChangeType<T>(element.Value);
            }
            catch (Exception e)
            {
                // Any parse or conversion failure falls through to the default; no error is
                // recorded.
                e.ToString();
            }

            return retValue;
        }

        public void Set<T>(string i_ElementName, T i_Value)
        {
            var lowered = i_ElementName.ToLowerInvariant();
            var element = _document.XPathSelectElement("config/" + lowered);

            if (element == null)
            {
                if (typeof(T).Assembly != typeof(object).Assembly)
                {
                    var temp = i_Value.ToXElement<T>();
                    // The serialized element takes the lowered name, the one Get looks up.
                    temp.Name = XName.Get(lowered);
                    _document.Root?.Add(temp);
                }
                else
                {
                    // A null value is written as an empty element.
                    _document.Root?.Add(new XElement(lowered, i_Value.SafeString()));
                }
            }
            else
            {
                if (typeof(T).Assembly != typeof(object).Assembly)
                {
                    var temp = i_Value.ToXElement<T>();
                    temp.Name = XName.Get(i_ElementName);

                    // Keeps the existing element and its name and swaps only its children;
                    // attributes written by the serializer on the root are not copied.
                    element.ReplaceAll(temp.Nodes());
                }
                else
                {
                    // Assigning Value replaces any child elements with plain text.
                    element.Value = i_Value.SafeString();
                }
            }
        }

        public bool Contains(string i_ElementName)
        {
            var lowered = i_ElementName.ToLowerInvariant();
            try
            {
                var element = _document.XPathSelectElement("config/" + lowered);

                if (element == null)
                    return false;
            }
            catch (Exception e)
            {
                e.ToString();
            }

            // Also returns true when the lookup throws, so an invalid name counts as present.
            return true;
        }
        public bool Remove(string i_ElementName)
        {
            var lowered = i_ElementName.ToLowerInvariant();
            XElement element = null;
            try
            {
                element = _document.XPathSelectElement("config/" + lowered);
                // Removing a key that is not there still reports success, as the interface
                // describes.
                if (element == null)
                    return true;

                element.Remove();
            }
            catch (Exception e)
            {
                e.ToString();
            }

            return true;
        }
        #endregion

        /// <summary>
        /// Assumes one complete element per line, as a saved file would have; elements spread over
        /// several lines are lost and reported.
        /// </summary>
        private XDocument SafeLoadXml(string i_Filename)
        {
            var doc = new XDocument(new XDeclaration("1.0", "UTF-8", "yes"), new XElement("config"));
            // Errors from the failed whole-file load are replaced by per-line errors.
            ParseErrors.Clear();

            var lines = File.ReadAllLines(i_Filename);
            string line = string.Empty;
            for (int index = 0; index < lines.Length; index++)
            {
                try
                {
                    line = lines[index];
                    XElement element;
                    using (var reader = XmlReader.Create(new StringReader(line), CreateReaderSettings()))
                    {
                        element = XElement.Load(reader);
                    }
                    doc.Root?.Add(element);
                }
                catch (XmlException x) when (!line.Equals("<config>", StringComparison.InvariantCultureIgnoreCase)
                                             && !line.Equals("</config>", StringComparison.InvariantCultureIgnoreCase)
                                             && x.Message != "Root element is missing.")
                {
                    ParseErrors.Add(new ParseError
                    {
                        Exception = x,
                        Message = x.Message,
                        Line = line,
                        LineNumber = index + 1,
                        PositionNumber = x.LinePosition,
                        Source = i_Filename
                    });
                }
                catch { }
            }
            return doc;
        }

        #endregion Methods

        /// <summary>
        /// Chooses what Load does when the file cannot be parsed as a whole.
        /// </summary>
        public enum LoadSafeties
        {
            None,
            ThrowOnBadXml,
            SafeLoad,
            Validate
        }
    }
}
