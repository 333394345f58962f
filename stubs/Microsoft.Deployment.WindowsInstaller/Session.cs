// Stand-in for the Windows Installer: the running install as a custom action sees it (its properties and its log).
using System;
using System.Collections.Generic;
using System.IO;

namespace Microsoft.Deployment.WindowsInstaller
{
    public class Session
    {
        private readonly Dictionary<string, string> properties = new Dictionary<string, string>();
        private readonly TextWriter log;

        // The log lines go to the given writer, as the installer writes them to its log file.
        public Session(TextWriter log)
        {
            this.log = log ?? TextWriter.Null;
        }

        // A property that was never set reads as the empty string, as in the installer.
        public string this[string property]
        {
            get
            {
                if (property == null) throw new ArgumentNullException(nameof(property));
                string value;
                return properties.TryGetValue(property, out value) ? value : "";
            }
            set
            {
                if (property == null) throw new ArgumentNullException(nameof(property));
                // Setting a property to the empty string removes it.
                if (string.IsNullOrEmpty(value))
                {
                    properties.Remove(property);
                }
                else
                {
                    properties[property] = value;
                }
            }
        }

        // The names of the properties that hold a value, in name order.
        public IEnumerable<string> PropertyNames
        {
            get
            {
                var names = new List<string>(properties.Keys);
                names.Sort(StringComparer.Ordinal);
                return names;
            }
        }

        public void Log(string msg)
        {
            log.WriteLine(msg);
        }
    }
}
