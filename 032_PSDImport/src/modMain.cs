/*
 * Converts a layered PSD file into a zipped graphics composition for a title designer. Main takes
 * one file path, calls PSDImporter.Import and prints the path of the written .gtzip file to
 * standard output, or an error message to standard error. Import first checks that the canvas size
 * is a supported broadcast size. It then walks the PSD's grouped frames, giving each group that
 * yields objects its own named layer and putting loose frames into the first or current layer.
 * ImportToLayer turns each visible frame into a text object or a bitmap-filled rectangle, and
 * bitmap frames are trimmed by Crop and passed through temporary PNG files before the composition
 * is zipped and saved.
 */
using System;
using System.Linq;
using Aurigma.GraphicsMill.Codecs.Psd;
using GraphicsEngine;
using D2DEngine;
using System.Threading;
using System.IO;
using System.Drawing;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using bmp = Aurigma.GraphicsMill.Bitmap;

namespace PSDImport
{
    [StandardModule]
    internal sealed class modMain
    {

        [STAThread()]
        public static void Main()
        {
            try
            {
                // Exactly one argument, the PSD path, is accepted; zero or several arguments end
                // in the Invalid Command Line message on standard error.
                if (My.MyProject.Application.CommandLineArgs.Count == 1)
                {
                    var p = My.MyProject.Application.CommandLineArgs[0];
                    if (!File.Exists(p))
                        throw new GraphicsException("File Not Found");
                    // The output keeps the source file name and appends .gtzip inside the temp
                    // folder, e.g. intro.psd becomes intro.psd.gtzip there.
                    var e = Path.GetTempPath() + Path.GetFileName(p) + ".gtzip";
                    PSDImporter.Import(p, e);
                    // The path is printed only after Import returned, as UTF-8 so non-ASCII file
                    // names reach the caller intact; it is the only text written to standard
                    // output.
                    Console.OutputEncoding = System.Text.Encoding.UTF8;
                    Console.WriteLine(e);
                }
                else
                {
                    throw new GraphicsException("Invalid Command Line");
                }
            }
            catch (Exception ex)
            {
                // Every failure, including file-not-found and unsupported dimensions, is reported
                // only by its message on standard error, and nothing goes to standard output.
                Console.Error.WriteLine(ex.Message);
            }
        }
    }

    /// <summary>
    /// All state is static, so the font list is shared by every Import call in the process.
    /// </summary>
    public class PSDImporter
    {

        /// <summary>
        /// Installed DirectWrite fonts, loaded on the first Import and reused afterwards;
        /// ImportToLayer loops over it, so it must only run after Import has filled it.
        /// </summary>
        private static GraphicsFont[] m_Fonts;

        /// <summary>
        /// Formats the size as WxH, e.g. 1920 and 1080 give 1920x1080, and accepts only the listed
        /// sizes; any other size throws with a message naming the rejected resolution.
        /// </summary>
        private static void CheckDimensions(int w, int h)
        {
            var resolution = Conversions.ToString(w) + "x" + Conversions.ToString(h);
            switch (resolution)
            {
                case "1920x1080":
                case "1280x720":
                case "3840x2160":
                case "3412x1920":
                case "4096x2160":
                case "7680x4320":
                case "720x576":
                case "768x576":
                case "720x480":
                    return;
                default:
                    throw new Exception("PSD file dimensions of " + resolution + " is not supported by the GT Title Designer.\r\nCreate a PSD file that is of standard broadcast dimensions (1920x1080 for example).");
            }
        }

        public static void Import(string szFilename, string szDest)
        {
            // Prefix for the temporary PNG files written per bitmap frame; ImportToLayer appends
            // the frame index and .png to it.
            var szTemp = Path.GetTempPath() + Path.GetFileName(szFilename);
            var PSD = new PsdReader(szFilename);
            CheckDimensions(PSD.Width, PSD.Height);
            if (m_Fonts == null)
            {
                m_Fonts = DWriteFontHelper.GetFonts();
            }

            GraphicsDocument doc;

            // The dummy factory only supplies a device for the composition, and it stays alive
            // until after the zip is saved because saving happens inside this block.
            using (var empty = new DummyFactory())
            {
                doc = new GraphicsDocument(PSD.Width, PSD.Height);
                using (var c = new GraphicsComposition(empty.Device, doc))
                {
                    // l is the layer that receives the next frames and c1 counts what was
                    // imported; while c1 is zero, loose frames go to the composition's first
                    // object, taken as the bottom layer.
                    LayerObject l = null;
                    int c1 = 0;

                    foreach (var itemframe in PSD.GroupedFrames)
                    {
                        if (itemframe is PsdGroupFrame)
                        {
                            var groupframe = (PsdGroupFrame)itemframe; // special case for group frame

                            // A layer left empty by an earlier group is reused instead of adding
                            // another one.
                            if (l == null || l.Composition.Objects.Count() > 0)
                                l = c.AddLayer();
                            ImportToLayer(c, l, groupframe.Frames.ToArray(), szTemp, true);

                            // Only a group that produced objects names its layer after the group
                            // and clears l, so the next frame starts a new layer; an empty group
                            // keeps its layer for reuse.
                            int newcount = l.Composition.Objects.Length;
                            if (newcount > 0)
                            {
                                l.Name = c.CreateUniqueName(itemframe.Name);
                                l = null;
                            }
                            c1 += newcount;

                        }
                        else
                        {
                            // Before anything was counted, a loose frame joins the first layer;
                            // afterwards it joins the current layer, or a new one after a named
                            // group.
                            if (c1 == 0)
                                l = (LayerObject)c.Objects[0];
                            else if (l == null)
                                l = c.AddLayer();
                            ImportToLayer(c, l, new[] { itemframe }, szTemp);
                            // Counted even when ImportToLayer skipped the frame as hidden,
                            // zero-sized or fully transparent.
                            c1 += 1;
                        }
                    }
                    if (c1 == 0)
                    {
                        // if no layers have been defined, we take all frames in the document objects (the bottom can be anything, even the background)
                        l = (LayerObject)c.Objects[0];
                        ImportToLayer(c, l, PSD.Frames.ToArray(), szTemp); // import any additional frames to the most-bottom layer
                    }

                    var b = c.ToZip(true);
                    b.Save(szDest);
                }
            }
        }

        /// <summary>
        /// Adds one object per visible frame of positive size to layer l, in the order of ff,
        /// keeping names unique across composition c; when cropLayer is set the layer is cropped
        /// afterwards.
        /// </summary>
        private static void ImportToLayer(GraphicsComposition c, LayerObject l, PsdFrame[] ff, string szTemp, bool cropLayer = false)
        {

            foreach (var frame in ff)
            {
                if (frame.Width > 0 & frame.Height > 0 & frame.IsVisible)
                {
                    try
                    {
                        GraphicsObject o = null;
                        if (frame is PsdTextFrame)
                        {

                            // this is a text frame, so we have to modify the parameters slightly
                            var tf = (PsdTextFrame)frame;
                            var text = new TextObject(l.Composition);
                            text.Text = tf.Text;
                            // PostScript-style names are split at the hyphen, e.g.
                            // Arial-BoldItalic gives family Arial and style part BoldItalic, which
                            // the checks below read for italic and bold.
                            var sz = tf.Font.Name.Split('-');
                            // PSD sizes are in points; multiplying by DpiX/72 gives pixels, e.g.
                            // 12 points at 144 dpi become 24.
                            text.LineSpacing = tf.Leading * (tf.DpiX / 72f);
                            text.FontSize = tf.FontSize * (tf.DpiX / 72f);
                            text.IgnoreOverhang = true;
                            // Style and Weight
                            if (tf.Font.Bold)
                                text.FontWeight = GraphicsFontWeight.FontWeightBold;
                            if (tf.Font.Italic)
                                text.FontStyle = GraphicsFontStyle.Italic;
                            if (sz.Length > 1)
                            {
                                if ((sz[1] ?? "").ToLower().Contains("italic"))
                                {
                                    text.FontStyle = GraphicsFontStyle.Italic;
                                }
                                if ((sz[1] ?? "").ToLower().Contains("bold"))
                                {
                                    text.FontWeight = GraphicsFontWeight.FontWeightBold;
                                }
                            }
                            // This runs after the bold checks, so the weight that remains is the
                            // PSD font's numeric weight, unless a matching installed font replaces
                            // it below.
                            text.FontWeight = (GraphicsFontWeight)tf.Font.Weight;
                            text.FontFamily = sz[0];
                            foreach (var font in m_Fonts)
                            {
                                // Binary, case-sensitive comparison of the family part with each
                                // installed font's family and face name joined by a space; the
                                // first match sets family, weight, style and stretch.
                                if (Operators.CompareString(sz[0], font.FamilyName + " " + font.Name, false) == 0)
                                {
                                    text.FontFamily = font.FamilyName;
                                    text.FontWeight = (GraphicsFontWeight)font.Weight;
                                    text.FontStyle = font.Style;
                                    text.FontStretch = font.Stretch;
                                    break;
                                }
                            }
                            // Justifications not listed leave TextAlign at the TextObject's
                            // default.
                            switch (tf.Justification)
                            {
                                case TextJustification.JustifyAll:
                                    {
                                        text.TextAlign = GraphicsTextAlign.AlignJustify;
                                        break;
                                    }
                                case TextJustification.Right:
                                    {
                                        text.TextAlign = GraphicsTextAlign.AlignRight;
                                        break;
                                    }
                                case TextJustification.Left:
                                    {
                                        text.TextAlign = GraphicsTextAlign.AlignLeft;
                                        break;
                                    }
                                case TextJustification.Center:
                                    {
                                        text.TextAlign = GraphicsTextAlign.AlignCenter;
                                        break;
                                    }
                            }
                            if (tf.Underline)
                            {
                                var td = new GraphicsTextDecoration();
                                td.Location = GraphicsTextDecorationLocation.Underline;
                                text.TextDecorations.Add(td);
                            }
                            if (tf.Strikeout)
                            {
                                var td = new GraphicsTextDecoration();
                                td.Location = GraphicsTextDecorationLocation.Strikeout;
                                text.TextDecorations.Add(td);
                            }
                            var tc = tf.Color.ToGdiPlusColor();
                            // Channels 0 to 255 are scaled to 0 to 1, e.g. 128 becomes about
                            // 0.502.
                            var cf = new ColorF((float)(tc.R / 255d), (float)(tc.G / 255d), (float)(tc.B / 255d), (float)(tc.A / 255d));
                            text.Fill.Type = GraphicsBrushType.ColorFill;
                            text.Fill.Color = cf;
                            o = text;
                            var r = tf.TextBox;
                            // An empty text box marks point text: the frame bounds plus 8 pixels
                            // are used, and text that is not right-aligned or justified may grow
                            // to fit.
                            if (r.IsEmpty)
                            {
                                r.X = tf.X;
                                r.Y = tf.Y;
                                r.Width = tf.Width + 8;
                                r.Height = tf.Height + 8;
                                if (text.TextAlign != GraphicsTextAlign.AlignRight & text.TextAlign != GraphicsTextAlign.AlignJustify)
                                    text.AutoSize = GraphicsAutoSize.AutoSizeGrow;
                            }
                            o.Dimensions = new GraphicsVector(r.Width, r.Height, 0);
                            o.Location = new GraphicsVector(r.X, r.Y, 0);
                        }
                        else
                        {
                            var b = frame.GetBitmap();
                            // w and h are cut to the canvas below, e.g. a 200-wide frame at X 1800
                            // on a 1920 canvas overflows by 80, so w becomes 120.
                            int w = frame.Width, h = frame.Height;
                            // crop
                            if (frame.X + frame.Width > c.Width) // right crop
                                w -= frame.X + frame.Width - c.Width;
                            if (frame.Y + frame.Height > c.Height) // bottom crop
                                h -= frame.Y + frame.Height - c.Height;
                            int ix = 0, iy = 0;
                            // For a frame starting left of the canvas, ix holds the negative
                            // offset, e.g. X -50 with width 200 gives w 150 and ix -50, so Crop
                            // scans bitmap columns 50 to 199.
                            if (frame.X < 0) // left crop
                            {
                                w += frame.X;
                                ix = frame.X;
                            }
                            if (frame.Y < 0) // top crop
                            {
                                h += frame.Y;
                                iy = frame.Y;
                            }
                            // Crop returns null when the visible part is fully transparent, and
                            // then no object is added for the frame.
                            b = Crop(b, ix, iy, w, h);
                            if (b is object)
                            {

                                // don't save bitmap in a stream, I've tried that. GraphicsBitmapSource doesn't support that. Ok, we'll just save it to a file.
                                var tempPath = szTemp + "." + Conversions.ToString(frame.Index) + ".png";
                                b.Save(tempPath);
                                var rO = new RectangleObject(l.Composition);
                                rO.Fill.Type = GraphicsBrushType.BitmapFill;
                                var bmpF = (GraphicsBitmapSource)rO.Fill.Bitmap;
                                bmpF.Source = tempPath;
                                // GetResource starts loading the PNG by path and the loop polls
                                // every 100 ms until Pending clears, with no time limit.
                                bmpF.GetResource();
                                while (bmpF.Pending)
                                {
                                    Thread.Sleep(100);
                                }

                                o = rO;
                                o.Dimensions = new GraphicsVector(b.Width, b.Height, 0);
                                // Negative positions clamp to 0 because Crop already removed the
                                // part left of or above the canvas.
                                w = frame.X;
                                if (w < 0)
                                    w = 0;
                                h = frame.Y;
                                if (h < 0)
                                    h = 0;
                                o.Location = new GraphicsVector(w, h, 0);
                            }

                        }

                        // generic properties
                        if (o is object)
                        {
                            o.Locked = frame.IsLocked;
                            o.Visible = frame.IsVisible;
                            o.Opacity = frame.Opacity;
                            // Names lose their dots and are cut to 15 characters; a clash is
                            // resolved by CreateUniqueName.
                            var szName = FormatName(frame.Name);
                            if (c.CheckUniqueName(szName))
                            {
                                o.Name = szName;
                            }
                            else
                            {
                                o.Name = c.CreateUniqueName(szName);
                            }

                            l.Composition.Add(o, true);
                        }

                    }
                    catch (Exception ex)
                    {
                        // Any failure in a frame leaves this method through the throw below, so
                        // the remaining frames are not imported and the error reaches Import's
                        // caller.
                        var ex2 = ex;
                        try
                        {
                            throw new Exception(ex.Message + "\r\n" + frame.Name + " " + Conversions.ToString(frame.Width) + "x" + Conversions.ToString(frame.Height), ex);
                            // to help debugging, add exception message to it
                        }
                        catch (Exception ex3)
                        {
                            throw ex2;
                        }
                    }
                }
            }
            // Runs after all frames, only for group layers, also when the group added nothing.
            if (cropLayer)
            {
                l.CropLayer();
            }
        }
        /// <summary>
        /// Strips every dot, not just an extension, and keeps at most 15 characters, e.g.
        /// logo.final.png becomes logofinalpng.
        /// </summary>
        private static string FormatName(string szName)
        {
            // remove extension
            szName = szName.Replace(".", "");
            // trim
            if (szName.Length > 15)
            {
                szName = szName.Substring(0, 15);
            }

            return szName;
        }

        /// <summary>
        /// Trims transparent margins on the right and bottom of the visible area and shifts out the
        /// part cut off on the left or top; ix and iy are zero or negative, and w and h are the
        /// visible size.
        /// </summary>
        private static bmp Crop(bmp b, int ix, int iy, int w, int h)
        {
            var xMin = 0;
            var yMin = 0;
            // Scans each row from the bottom, right to left; xMin ends as one past the rightmost
            // opaque column in any row, and a row stops at its first opaque pixel.
            for (int y = h - 1 - iy; y >= -iy; y -= 1)
            {
                for (int x = w - 1 - ix; x >= -ix; x -= 1)
                {
                    if (!b.GetPixel(x, y).IsTransparent)
                    {
                        if (x + 1 <= xMin)
                            break;
                        xMin = x + 1;
                        break;
                    }
                }
            }

            // Only columns left of that edge are scanned, bottom to top; yMin ends as one past the
            // lowest opaque row.
            for (int x = xMin - 1; x >= -ix; x -= 1)
            {
                for (int y = h - 1 - iy; y >= -iy; y -= 1)
                {
                    if (!b.GetPixel(x, y).IsTransparent)
                    {
                        if (y + 1 <= yMin)
                            break;
                        yMin = y + 1;
                        break;
                    }
                }
            }

            // A zero edge means no opaque pixel was found, since x and y never go below zero here.
            if (xMin == 0 | yMin == 0) // everything is transparent
            {
                return null;
            }
            else
            {
                // crop it
                var newBitmap = new bmp(xMin + ix, yMin + iy, Aurigma.GraphicsMill.PixelFormat.Format32bppArgb);
                // Drawing at the negative offset moves the cut-off columns and rows outside the
                // new bitmap, e.g. xMin 180 and ix -50 give width 130 with source column 50 at
                // column 0.
                newBitmap.Draw(b, ix, iy, Aurigma.GraphicsMill.Transforms.CombineMode.Copy);
                return newBitmap;
            }
        }
    }

}
