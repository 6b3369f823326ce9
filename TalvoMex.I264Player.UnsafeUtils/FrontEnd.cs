using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace TalvoMex.I264Player.UnsafeUtils
{
    /// <summary>
    /// Encapsulates the unsafe bitmap and region operations.
    /// </summary>
    public static class FrontEnd
    {
        /// <summary>
        /// Creates a draw region that surrounds all non transparent areas in the specified <see cref="Bitmap"/>
        /// reference, using the specified color as the transparency key.
        /// </summary>
        /// <param name="bitmap">The <see cref="Bitmap"/> reference to build the optimized draw <see cref="Region"/> for.</param>
        /// <param name="transparencyKey">The <see cref="Color"/> to be treated as the transparency key.</param>
        /// <returns>The allocated <see cref="Region"/> object reference this function creates.</returns>
        public static Region CreateNonTransparentRegion(Bitmap bitmap, Color transparencyKey)
        {
            if (bitmap == null)
            {
                throw new ArgumentNullException("Bitmap", "Bitmap cannot be null!");
            }

            GraphicsUnit units = GraphicsUnit.Pixel;
            Rectangle rect = Rectangle.Truncate(bitmap.GetBounds(ref units));
            BitmapData bitmapData = bitmap.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);

            unsafe
            {
                uint* ptrData = (uint*)bitmapData.Scan0.ToPointer();
                // Packing A, R, G, B into one uint matches how a Format32bppArgb pixel reads as a
                // uint on little-endian Windows.
                uint colorKey = (uint)((transparencyKey.A << 24) | (transparencyKey.R << 16) | (transparencyKey.G << 8) | transparencyKey.B);
                int height = rect.Height, width = rect.Width;
                GraphicsPath gp = new GraphicsPath();
                
                for (int y = 0; y < height; ++y)
                {
                    byte* pRow = (byte*)ptrData;

                    for (int x = 0; x < width; )
                    {
                        if (*ptrData == colorKey)
                        {
                            // transparent run found!
                            int runStart = x;
                            for (; x < width && *ptrData == colorKey; ++x, ++ptrData) ;
                            // A run of key pixels at x = 3, 4 and 5 gives Rectangle(3, y, 3, 1).
                            gp.AddRectangle(new Rectangle(runStart, y, x - runStart, 1));
                        }
                        // After a run, x sits on a non-key pixel, or on width, so skipping it
                        // loses nothing and x past width still ends the row.
                        ++x; ++ptrData;
                    }

                    // Jump from the saved row start by Stride rather than continuing from ptrData,
                    // because Stride can include padding and ptrData may have run one pixel past
                    // the row end.
                    ptrData = (uint*)(pRow + bitmapData.Stride);
                }

                // Start from the whole image and remove only the transparent runs, so every other
                // pixel stays drawable.
                Region drawRegion = new Region(rect);
                drawRegion.Exclude(gp);
                gp.Dispose();
                bitmap.UnlockBits(bitmapData);
                return drawRegion;
            }
        }
    }
}
