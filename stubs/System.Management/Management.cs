// A stand-in for WMI's System.Management, which Linux lacks (Mono's throws NotImplementedException).
// Only what WinDump calls is here. The instances of a class X are read from the file X.txt in the
// folder that the environment variable WMI_DATA names, as `wmic path X get /format:list` writes
// them: Name=Value lines, with blank lines between instances. An empty value is null, as WMI gives;
// with no variable or no file there are no instances. ManagementDateTimeConverter reads the datetime
// values that WMI gives as text.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class SelectQuery
    {
        public SelectQuery(string queryString)
        {
            ClassName = Regex.Match(queryString, @"\bfrom\s+(\w+)", RegexOptions.IgnoreCase).Groups[1].Value;
        }

        public string ClassName { get; }
    }

    public class ManagementObjectSearcher
    {
        private readonly SelectQuery query;

        public ManagementObjectSearcher(SelectQuery query)
        {
            this.query = query;
        }

        public IEnumerable<ManagementObject> Get()
        {
            string folder = Environment.GetEnvironmentVariable("WMI_DATA");
            string file = folder == null ? null : Path.Combine(folder, query.ClassName + ".txt");
            if (file == null || !File.Exists(file)) yield break;

            var properties = new Dictionary<string, object>();
            // Split at \n alone and drop every \r: wmic may end its lines with \r\r\n.
            foreach (string raw in File.ReadAllText(file).Split('\n'))
            {
                string line = raw.TrimEnd('\r');
                int equals = line.IndexOf('=');
                if (equals > 0)
                {
                    string value = line.Substring(equals + 1);
                    properties[line.Substring(0, equals)] = value.Length == 0 ? null : value;
                }
                else if (line.Length == 0 && properties.Count > 0)
                {
                    yield return new ManagementObject(properties);
                    properties = new Dictionary<string, object>();
                }
            }
            if (properties.Count > 0) yield return new ManagementObject(properties);
        }
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            this.properties = properties;
        }

        /// <summary>The property's value; null where it is empty or not listed.</summary>
        public object GetPropertyValue(string propertyName)
        {
            object value;
            properties.TryGetValue(propertyName, out value);
            return value;
        }
    }

    public static class ManagementDateTimeConverter
    {
        /// <summary>
        /// WMI's datetime text, yyyyMMddHHmmss.ffffff followed by the offset from UTC in minutes
        /// (+180, -300), as the local time of this machine.
        /// </summary>
        public static DateTime ToDateTime(string dmtfDate)
        {
            DateTime time = DateTime.ParseExact(dmtfDate.Substring(0, 21), "yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture);
            int offset = int.Parse(dmtfDate.Substring(21), CultureInfo.InvariantCulture);
            return DateTime.SpecifyKind(time.AddMinutes(-offset), DateTimeKind.Utc).ToLocalTime();
        }
    }
}
