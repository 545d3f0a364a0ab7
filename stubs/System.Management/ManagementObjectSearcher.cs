// Stand-in for WMI (Windows' management service), whose System.Management throws
// NotImplementedException under Mono. It holds only what the updater's port scan calls and answers
// the one query it makes, Win32_USBControllerDevice, from the registry keys that an FTDI USB serial
// device writes (the SDM-3R stand-in writes the same keys).
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;

namespace System.Management
{
    public class ManagementObjectSearcher : IDisposable
    {
        private const string FtdiBusKey = @"SYSTEM\CurrentControlSet\Enum\FTDIBUS";
        private readonly string query;

        public ManagementObjectSearcher(string scope, string query)
        {
            this.query = query;
        }

        /// <summary>
        /// One object per FTDIBUS device instance whose PortName exists; a port link left dangling
        /// counts as unplugged.
        /// </summary>
        public ManagementObjectCollection Get()
        {
            if (!query.EndsWith("FROM Win32_USBControllerDevice", StringComparison.OrdinalIgnoreCase))
            {
                throw new NotSupportedException(query);
            }
            var found = new List<ManagementObject>();
            using (RegistryKey bus = Registry.LocalMachine.OpenSubKey(FtdiBusKey))
            {
                foreach (string device in bus == null ? new string[0] : bus.GetSubKeyNames())
                {
                    using (RegistryKey deviceKey = bus.OpenSubKey(device))
                    {
                        foreach (string instance in deviceKey.GetSubKeyNames())
                        {
                            using (RegistryKey parameters = deviceKey.OpenSubKey(instance + @"\Device Parameters"))
                            {
                                string port = parameters == null ? null : parameters.GetValue("PortName") as string;
                                if (port != null && File.Exists(port))
                                {
                                    found.Add(new ManagementObject(string.Format(
                                        @"\\{0}\root\cimv2:Win32_PnPEntity.DeviceID=""FTDIBUS\\{1}\\{2}""",
                                        Environment.MachineName, device, instance)));
                                }
                            }
                        }
                    }
                }
            }
            return new ManagementObjectCollection(found);
        }

        /// <summary>Nothing to release: the registry keys are closed as they are read.</summary>
        public void Dispose()
        {
        }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            this.objects = objects;
        }

        public IEnumerator GetEnumerator()
        {
            return objects.GetEnumerator();
        }

        public void Dispose()
        {
            objects.Clear();
        }
    }

    public class ManagementObject
    {
        private readonly string dependent;

        internal ManagementObject(string dependent)
        {
            this.dependent = dependent;
        }

        /// <summary>
        /// Win32_USBControllerDevice's Dependent, the device's WMI path; no other property is held.
        /// </summary>
        public object this[string propertyName]
        {
            get
            {
                if (propertyName != "Dependent")
                {
                    throw new NotSupportedException(propertyName);
                }
                return dependent;
            }
        }
    }
}
