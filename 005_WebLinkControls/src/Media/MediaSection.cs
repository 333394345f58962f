/*
 * Defines the "media" configuration section that MediaHelper reads: a default collection of
 * elements, each pairing a required extension, which is also the element's key, with a required
 * MIME type.
 */
using System.Configuration;

namespace WebLinkControls.Media
{
    public class MediaSection : ConfigurationSection
    {
        /// <summary>
        /// As the default collection, the elements sit directly inside the section element rather
        /// than inside a named child element.
        /// </summary>
        [ConfigurationProperty("extensions", IsDefaultCollection = true)]
        public MediaExtensionElementCollection Extensions
        {
            get
            {
                return (MediaExtensionElementCollection)base["extensions"];
            }
            set
            {
                base["extensions"] = value;
            }
        }
    }

    public class MediaExtensionElement : ConfigurationElement
    {
        [ConfigurationProperty("extension", IsRequired = true, IsKey = true)]
        public string Extension
        {
            get
            {
                return (string)base["extension"];
            }
            set
            {
                base["extension"] = value;
            }
        }

        [ConfigurationProperty("mime", IsRequired = true)]
        public string Mime
        {
            get
            {
                return (string)base["mime"];
            }
            set
            {
                base["mime"] = value;
            }
        }
    }

    [ConfigurationCollection(typeof(MediaExtensionElement))]
    public class MediaExtensionElementCollection : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement()
        {
            return new MediaExtensionElement();
        }

        /// <summary>
        /// Keying on Extension is what lets the configuration system match, remove or replace
        /// entries by extension.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((MediaExtensionElement)element).Extension;
        }
    }
}
