/*
 * Runs as a single background helper that keeps PNG thumbnails of discovered sources in a
 * machine-wide cache folder. Main loads the native library, refuses to run beside another copy of
 * itself, lowers its priority and builds the checkerboard once. Every four seconds it exits if the
 * main application's processes are gone. Otherwise it asks discovery for addresses and, for each
 * one whose thumbnail is missing or stale and which has not recently timed out, grabs one preview
 * frame and saves it over the grid. m_TimeoutSources carries timeout times across cycles so a
 * silent source is retried at most once a minute.
 */
using OMTHelper;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading;

namespace OMTHelper
{
    class Program
    {
        /// <summary>
        /// Set in Main before any path is built; GetThumbnailPath depends on it.
        /// </summary>
        static string m_CachePath;
        /// <summary>
        /// Built once at 160x90 and cloned for each thumbnail, so the original is never drawn on.
        /// </summary>
        static Bitmap m_Grid;
        /// <summary>
        /// Maps an address to the time of its last receive timeout. Entries are overwritten but
        /// never removed, and exceptions do not add entries.
        /// </summary>
        static Dictionary<string, DateTime> m_TimeoutSources = new Dictionary<string, DateTime>();

        const int thumbnailExpiryMinutes = 5;
        const int failedCheckTimeoutMinutes = 1;
        const int checkIntervalMilliseconds = 4000;

        /// <summary>
        /// Only letters and digits of the address survive, so "PC-1 (Cam 2)" becomes "PC1Cam2.png",
        /// and two addresses differing only in punctuation share one file.
        /// </summary>
        static string GetThumbnailPath(string address)
        {
            return m_CachePath + @"\" + StringUtils.Sanitize(address) + ".png";
        }

        static void Main(string[] args)
        {
            try
            {
                // Without the native library from the x64 subfolder the helper quits before
                // creating the cache or starting discovery.
                if (Kernel32.LoadLibrary(@"x64\libvmx.dll") == IntPtr.Zero)
                {
                    Console.WriteLine("libvmx not found. Exiting...");
                    return;
                }

                var currentProcess = System.Diagnostics.Process.GetCurrentProcess();

                // Any other process with this name is another helper, so this copy exits and only
                // one writes the cache.
                foreach (var process in System.Diagnostics.Process.GetProcessesByName(currentProcess.ProcessName))
                {
                    if (process.Id != currentProcess.Id)
                    {
                        Console.WriteLine("Helper already running. Exiting...");
                        return;
                    }
                }

                currentProcess.PriorityClass = System.Diagnostics.ProcessPriorityClass.BelowNormal;
                Console.WriteLine("Low Priority Set");

                m_CachePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\OMTHelper";

                if (!System.IO.Directory.Exists(m_CachePath))
                    System.IO.Directory.CreateDirectory(m_CachePath);

                m_Grid = ImageUtils.CreateGrid(new Size(160, 90));

                // A null discovery instance skips the loop, and Main simply returns.
                var discovery = libomtnet.OMTDiscovery.GetInstance();
                if (discovery != null)
                {
                    while (true)
                    {
                        // Sleeping first means the first check runs four seconds after start.
                        Thread.Sleep(checkIntervalMilliseconds);

                        Console.WriteLine(".");

                        try
                        {
                            bool running = false;
                            // Either process name keeps the helper alive. An exception here is
                            // only logged, and the loop goes on as if the application were
                            // running.
                            if (System.Diagnostics.Process.GetProcessesByName("calnerel64").Length > 0)
                                running = true;
                            if (System.Diagnostics.Process.GetProcessesByName("calneRel.vshost").Length > 0)
                                running = true;

                            if (!running)
                            {
                                Console.WriteLine("Exiting due to main application not running...");
                                return;
                            }
                        }
                        catch (Exception ex)
                        {
                            Console.WriteLine(ex.ToString());
                        }

                        try
                        {
                            // An exception anywhere in this block abandons the remaining addresses
                            // for this cycle; they are tried again on the next one.
                            var addresses = discovery.GetAddresses();

                            if (addresses != null)
                            {
                                foreach (var address in addresses)
                                {
                                    var thumbnailPath = GetThumbnailPath(address);

                                    bool needsCheck = false;
                                    if (System.IO.File.Exists(thumbnailPath))
                                    {
                                        FileInfo info = new FileInfo(thumbnailPath);

                                        // refresh thumbnails every 5 minutes
                                        if (info.LastWriteTime < DateTime.Now.AddMinutes(-thumbnailExpiryMinutes))
                                            needsCheck = true;

                                    }
                                    else
                                        needsCheck = true;

                                    // limit failed update cycles to failedCheckTimeoutMinutes
                                    if (needsCheck)
                                    {
                                        DateTime timeout;
                                        if (m_TimeoutSources.TryGetValue(address, out timeout))
                                        {
                                            // A timeout recorded 30 seconds ago is later than now
                                            // minus one minute, so the source is skipped until
                                            // that minute has passed.
                                            if (timeout > DateTime.Now.AddMinutes(-failedCheckTimeoutMinutes))
                                                needsCheck = false;
                                        }
                                    }

                                    if (needsCheck)
                                    {
                                        try
                                        {
                                            Console.WriteLine("Connecting: " + address);
                                            // BGRA is requested to match the Format32bppArgb
                                            // layout used to wrap the frame below.
                                            using (var receiver = new libomtnet.OMTReceive(address,
                                                libomtnet.OMTFrameType.Video,
                                                libomtnet.OMTPreferredVideoFormat.BGRA,
                                                libomtnet.OMTReceiveFlags.Preview))
                                            {
                                                libomtnet.OMTMediaFrame frame = new libomtnet.OMTMediaFrame();

                                                // Waits up to 5000 ms for one video frame; a false
                                                // result records a timeout instead of writing a
                                                // file.
                                                if (receiver.Receive(libomtnet.OMTFrameType.Video, 5000, ref frame))
                                                {
                                                    Console.WriteLine("Thumbnail.Received");
                                                  
                                                    // The frame is wrapped using its own stride, then
                                                    // drawn stretched onto the full grid. A 1920x1080
                                                    // frame scales exactly by 12, while other aspect
                                                    // ratios are distorted, and transparent pixels let
                                                    // the checkerboard show.
                                                    using (Bitmap imported = new Bitmap(frame.Width, frame.Height, frame.Stride, System.Drawing.Imaging.PixelFormat.Format32bppArgb, frame.Data))
                                                    {
                                                        using (Bitmap b = (Bitmap)m_Grid.Clone())
                                                        {
                                                            using (Graphics g = Graphics.FromImage(b))
                                                            {
                                                                g.DrawImage(imported, new Rectangle(0, 0, b.Width, b.Height));
                                                            }
                                                            // Saving overwrites the file, and the new write time
                                                            // restarts the five-minute refresh clock.
                                                            b.Save(GetThumbnailPath(address), System.Drawing.Imaging.ImageFormat.Png);
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    Console.WriteLine("Thumbnail.Timeout");

                                                    // A later successful save does not remove this
                                                    // entry. Once it is over a minute old it no longer
                                                    // blocks checks.
                                                    if (m_TimeoutSources.ContainsKey(address))
                                                        m_TimeoutSources[address] = DateTime.Now;
                                                    else
                                                        m_TimeoutSources.Add(address, DateTime.Now);
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            Console.WriteLine(ex.ToString());
                                        }

                                        // Pauses half a second after each attempt, whether it
                                        // succeeded, timed out or failed.
                                        Thread.Sleep(500);
                                    }

                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Console.WriteLine(ex.ToString());
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors outside the loop end Main, and so the helper process.
                Console.WriteLine(ex.ToString());
            }
        }
    }
}
