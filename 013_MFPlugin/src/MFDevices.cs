/*
 * Enumerates Media Foundation video capture sources and wraps each activation object in an
 * MFDevice. Unless all devices are requested, only devices whose name contains an entry from
 * devices.xml, found beside the assembly, are kept and the rest are disposed. The name list here
 * is shared with MFDevice so that duplicate friendly names get suffixes. Refresh disposes the
 * previous devices before it enumerates again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml;
using AVSDK;
using MediaFoundation;

namespace MFPlugin
{
    public class MFDevices : AVDevices {
        private MFDevice[] m_Devices;

        /// <summary>
        /// Substrings loaded from devices.xml. When the list is empty, Refresh() keeps no devices.
        /// </summary>
        private List<string> m_SupportedDevices;

        /// <summary>
        /// Filled by each MFDevice constructor. A refresh clears it, so numbering of duplicate
        /// names starts again.
        /// </summary>
        internal List<string> m_Names;

        /// <summary>
        /// Media Foundation returns a CoTaskMem array of IMFActivate pointers; the caller must
        /// release each pointer and free the array.
        /// </summary>
        [DllImport("MF.dll")]
        private static extern int MFEnumDeviceSources(IMFAttributes pAttributes, ref IntPtr pppSourceActivate, ref uint pcSourceActivate);

        public void Refresh()
        {
            Refresh(false);
        }

        public void Refresh(bool showAllDevices) {
            // Destroy any existing devices
            if (m_Devices != null)
            {
                for (int i = 0; i < m_Devices.Length; i++)
                    m_Devices[i].Dispose();

                // If the enumeration below fails, the device list stays this empty array.
                m_Devices = new MFDevice[0];
                m_Names.Clear();
            }

            IMFAttributes attr = null;

            int hr = MFExtern.MFCreateAttributes(out attr, 1);
            if (hr == 0)
            {
                try
                {
                    // Limits enumeration to video capture sources.
                    attr.SetGUID(MFAttributesClsid.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE, CLSID.MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_VIDCAP_GUID);

                    IntPtr activateRawPtr = IntPtr.Zero;
                    uint count = 0;
                    hr = MFEnumDeviceSources(attr, ref activateRawPtr, ref count);

                    if (hr == 0)
                    {
                        try
                        {
                            List<MFDevice> list = new List<MFDevice>();

                            if (count > 0)
                            {
                                // Compare all video devices, store the ones we can
                                // read from, and destroy all the others
                                for (int i = 0; i < count; i++)
                                {
                                    // Convert into Activation handle
                                    IntPtr activateObjPtr = Marshal.ReadIntPtr(activateRawPtr, IntPtr.Size * i);
                                    try
                                    {
                                        // GetObjectForIUnknown adds its own reference, so
                                        // releasing the raw pointer in the finally block leaves
                                        // the wrapper, and the device, alive.
                                        IMFActivate activate = (IMFActivate)Marshal.GetObjectForIUnknown(activateObjPtr);
                                        MFDevice d = new MFDevice(this, activate);

                                        // Show all devices or only supported ones?
                                        bool show = false;
                                        if (showAllDevices)
                                        {
                                            show = true;
                                        }
                                        else
                                        {
                                            foreach (var s in m_SupportedDevices)
                                            {
                                                // Case-insensitive substring test on the full name,
                                                // " MF" suffix included. Example: an entry "webcam"
                                                // matches "USB Webcam MF".
                                                if (d.Name.ToLower().Contains(s.ToLower()))
                                                {
                                                    show = true;
                                                    break;
                                                }
                                            }
                                        }
                                        if (show)
                                        {
                                            // Add this one to the list
                                            list.Add(d);
                                        }
                                        else
                                        {
                                            // A rejected device has already added its name to
                                            // m_Names, so a later shown device with the same
                                            // friendly name still gets a numeric suffix.
                                            d.Dispose();
                                        }
                                    }

                                    finally
                                    {
                                        // Runs even if the MFDevice constructor throws, so the
                                        // array's reference to each element is always dropped.
                                        Marshal.Release(activateObjPtr);
                                    }
                                }
                            }

                            // Save the list
                            m_Devices = list.ToArray();
                        }
                        finally
                        {
                            // Release the services
                            if (activateRawPtr != IntPtr.Zero)
                                Marshal.FreeCoTaskMem(activateRawPtr);
                        }
                    }
                }
                finally
                {
                    // Release the old value
                    Marshal.ReleaseComObject(attr);
                }
            }
        }

        /// <summary>
        /// devices.xml is read as device elements under a devices root, each with a name attribute.
        /// A null XmlResolver stops the loader from resolving external resources. A missing file
        /// leaves the filter empty.
        /// </summary>
        public MFDevices() {
            m_Devices = new MFDevice[0];
            m_SupportedDevices = new List<string>() { };
            m_Names = new List<string>();

            string devFile = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\devices.xml";
            if (File.Exists(devFile))
            {
                XmlDocument xml = new XmlDocument();
                xml.XmlResolver = null;
                xml.Load(devFile);

                foreach (XmlNode n in xml.SelectNodes("devices/device"))
                {
                    XmlNode nn = n.Attributes.GetNamedItem("name");
                    if (nn != null)
                        m_SupportedDevices.Add(nn.InnerText);
                }
            }

            // Refresh the list of device
            this.Refresh();
        }

        public override int GetDeviceCount() {
            return m_Devices.Length;
        }

        public override AVDevice GetDevice(int index)
        {
            // The index goes straight to the array, so an out-of-range value throws
            // IndexOutOfRangeException.
            return m_Devices[index];
        }

        protected override void DisposeInternal() {
            if (m_Devices != null)
            {
                for (int i = 0; i < m_Devices.Length; i++)
                    m_Devices[i].Dispose();

                m_Devices = null;
            }

            base.DisposeInternal();
        }
    }
}
