/*
 * Wraps one enumerated video capture activation object as an AV device with a single forward
 * channel. The constructor reads the friendly name and makes it unique through the name list
 * shared with the owning MFDevices. MFChannel later uses the activation object to create and shut
 * down the media source.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using AVSDK;
using MediaFoundation;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace MFPlugin
{
    public class MFDevice : AVDevice 
    {
        private IMFActivate m_Activate;

        private string m_Name;

        private MFChannel m_Channel;

        internal IMFActivate Activate
        {
            get
            {
                return m_Activate;
            }
        }

        public MFDevice(MFDevices ds, IMFActivate act) {
            m_Name = "Unknown";
            m_Channel = null;

            m_Activate = act;

            StringBuilder sb = new StringBuilder(1024);
            int sz = 0;
            // If reading the name fails, the device stays "Unknown" and no name is added to the
            // shared list.
            int hr = act.GetString(MFAttributesClsid.MF_DEVSOURCE_ATTRIBUTE_FRIENDLY_NAME, sb, 1024, out sz);
            if (hr == 0)
            {
                m_Name = sb.ToString();

                string n = m_Name;
                int num = 1;
                // Duplicates get a counter suffix. A first "Cam" stays "Cam"; a second finds "Cam"
                // taken and becomes "Cam 1"; a third finds "Cam" and "Cam 1" taken and becomes
                // "Cam 2".
                while (ds.m_Names.Contains(n))
                {
                    n = m_Name + " " + Conversions.ToString(num);
                    checked
                    {
                        ++num;
                    }
                }
                m_Name = n;
                ds.m_Names.Add(m_Name);
            }

            // Create the channel - only one available?
            m_Channel = new MFChannel(this);
        }

        public override string Name
        {
            get
            {
                // The " MF" suffix is part of the name that MFDevices matches against its
                // supported-device list.
                return m_Name + " MF";
            }
        }

        public override int GetChannelCount(AVChannelType type) {
            if (type == AVChannelType.AVChannelType_Forward)
                return 1;
            else
                return 0;
        }

        /// <summary>
        /// Index and type are ignored; the one channel is returned for any arguments.
        /// </summary>
        public override AVChannel GetChannel(int index, AVChannelType type) {
            return m_Channel;
        }

        protected override void DisposeInternal() {
            if (m_Activate != null)
            {
                Marshal.ReleaseComObject(m_Activate);
                m_Activate = null;
            }

            base.DisposeInternal();
        }

        /// <summary>
        /// Stream index value that makes the source reader address the first video stream.
        /// </summary>
        public const int MF_SOURCE_READER_FIRST_VIDEO_STREAM = -4;
    }
}
