using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Net.Talnotra.Icon
{
    /// <summary>
    /// A class that are setters or getters for the bits of the given Bitmap object.
    /// </summary>
    public class BitmapBits : IDisposable
    {
        private Bitmap target;
        private BitmapData bitmapData;
        private Rectangle bounds;
        private int stride;
        private BitmapBitsData valueOfData;

        #region Dispose

        /// <summary>
        /// IDisposable.Dispose.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private bool disposedValue = false;

        /// <summary>
        /// Often used procedure in implementing the IDisposable.Dispose method.
        /// </summary>
        /// <param name="disposing"> To identify who calls this method. </param>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (valueOfData.dataChanged)
                    {
                        /* unlock bits and update content if any data is changed. */
                        UnlockBits();
                    }
                    else
                    {
                        UnlockBitsOnNoChange();
                    }
                }
            }
            disposedValue = true;
        }

        /// <summary>
        /// Unlock bits and update content if updated
        /// </summary>
        private void UnlockBits()
        {
            unsafe
            {
                byte* currentBytePointer = (byte*)bitmapData.Scan0;
                int rightMargin = this.stride - bounds.Width * 4;
                for (int row = 0; row < bounds.Height; row++)
                {
                    for (int column = 0; column < bounds.Width; column++)
                    {
                        /* set bytes from color properties in a pixel. */
                        Color pixelColor = valueOfData.data[column, row];
                        currentBytePointer[3] = pixelColor.A;
                        currentBytePointer[2] = pixelColor.R;
                        currentBytePointer[1] = pixelColor.G;
                        currentBytePointer[0] = pixelColor.B;

                        /* Go next pixel. */
                        currentBytePointer += 4;
                    }
                    /* Next line (row) uses another stride which is computed as right margin. */
                    currentBytePointer += rightMargin;
                }
            }

            target.UnlockBits(bitmapData);
        }

        private void UnlockBitsOnNoChange()
        {
            target.UnlockBits(bitmapData);
        }

        /// <summary>
        /// A deepest bit structure of BitmapBit class.
        /// </summary>
        public BitmapBitsData Data
        {
            get { return this.valueOfData; }
        }

        #endregion  /* #region Dispose */




        /// <summary>
        /// Creates a access provider to <see cref="Bitmap"/> object bits.
        /// 
        /// This constructor uses LockBits method and requires System.Drawing.Imaging namespace.
        /// </summary>
        public BitmapBits(Bitmap target)
        {
            if (target == null)
                throw new ArgumentNullException("target");
            this.target = target;
            LockBits();
        }

        private void LockBits()
        {
            this.bounds = new Rectangle(0, 0, target.Width, target.Height);
            this.bitmapData = target.LockBits(this.bounds,
                ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);
            this.stride = this.bitmapData.Stride;
            this.valueOfData = new BitmapBitsData(bounds.Width, bounds.Height);

            unsafe
            {
                byte* currentBytePointer = (byte*)bitmapData.Scan0;
                int rightMargin = this.stride - bounds.Width * 4;
                for (int row = 0; row < bounds.Height; row++)
                {
                    for (int column = 0; column < bounds.Width; column++)
                    {
                        /* get bytes into color properties from a pixel. */
                        Color pixelColor = Color.FromArgb(currentBytePointer[3], currentBytePointer[2],
                            currentBytePointer[1], currentBytePointer[0]);
                        this.valueOfData.data[column, row] = pixelColor;

                        /* Go next pixel. */
                        currentBytePointer += 4;
                    }
                    /* Next line (row) uses another stride which is computed as right margin. */
                    currentBytePointer += rightMargin;
                }
            }
        }

        /// <summary>
        /// Operate on a function with two argumens in lock settings.
        /// </summary>
        /// <param name="target"> A target image to be operated. </param>
        /// <param name="operation"> The operation performing on a single pixel. </param>
        public static void OperateOnLock32bitArgb(Bitmap target, Func<Point, Color, Color> operation)
        {
            /* computes the bounds of the target bitmap. */
            Rectangle bounds = new Rectangle(0, 0, target.Width, target.Height);

            /* lock target.Bits. */
            var data = target.LockBits(bounds, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb);

            /* Bitmap data are not actually aligned like pixels in many case, we use stride here. 
             * Imagine that an integer that have 1024 pixels in one row might not be aligned like below.
             * 
             * Row n          : | 0 | 1 | 2 | 3 | ......... | 1023 |
             * Row n+1        : | 0 | 1 | 2 | 3 | ......... | 1023 |
             * 
             * In actual register image it will be like this.
             * 
             * Row n | stride alignment | dummy region |
             * Row n+1 | stride alignment | dummy region |
             * 
             * In actual the walking address pointer wraps around on this dummy on the memory.
             * 
             * This situation requires slightly complex address walking procedure.
             */
            int stride = data.Stride;
            try
            {
                unsafe
                {
                    byte* currentBytePointer = (byte*)data.Scan0;
                    int rightMargin = stride - bounds.Width * 4;
                    for (int row = 0; row < bounds.Height; row++)
                    {
                        for (int column = 0; column < bounds.Width; column++)
                        {
                            /* get bytes into color properties from a pixel. */
                            Color pixelColor = Color.FromArgb(currentBytePointer[3], currentBytePointer[2], 
                                currentBytePointer[1], currentBytePointer[0]);

                            /* An operation requiring the current pixel and the position. */
                            Color processedColor = operation(new Point(column, row), pixelColor);

                            /* set bytes from color properties in a pixel. */
                            currentBytePointer[3] = processedColor.A;
                            currentBytePointer[2] = processedColor.R;
                            currentBytePointer[1] = processedColor.G;
                            currentBytePointer[0] = processedColor.B;

                            /* Go next pixel. */
                            currentBytePointer += 4;
                        }
                        /* Next line (row) uses another stride which is computed as right margin. */
                        currentBytePointer += rightMargin;
                    }
                }
            }
            finally
            {
                /* unlock target.Bits, even when the operation throws. */
                target.UnlockBits(data);
            }
        }

        /// <summary>
        /// Operate on a function with two argumens in lock settings.
        /// </summary>
        /// <param name="target"> A target image to be operated. </param>
        /// <param name="operation"> The operation performing on a single pixel. </param>
        public static void OperateOnLock24bitRgb(Bitmap target, Func<Point, Color, Color> operation)
        {
            /* computes the bounds of the target bitmap. */
            Rectangle bounds = new Rectangle(0, 0, target.Width, target.Height);

            /* lock target.Bits. */
            var data = target.LockBits(bounds, ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb);

            /* Bitmap data are not actually aligned like pixels in many case, we use stride here. 
             * Imagine that an integer that have 1024 pixels in one row might not be aligned like below.
             * 
             * Row n          : | 0 | 1 | 2 | 3 | ......... | 1023 |
             * Row n+1        : | 0 | 1 | 2 | 3 | ......... | 1023 |
             * 
             * In actual register image it will be like this.
             * 
             * Row n | stride alignment | dummy region |
             * Row n+1 | stride alignment | dummy region |
             * 
             * In actual the walking address pointer wraps around on this dummy on the memory.
             * 
             * This situation requires slightly complex address walking procedure.
             */
            int stride = data.Stride;

            try
            {
                unsafe
                {
                    byte* currentBytePointer = (byte*)data.Scan0;
                    int rightMargin = stride - bounds.Width * 3;
                    for (int row = 0; row < bounds.Height; row++)
                    {
                        for (int column = 0; column < bounds.Width; column++)
                        {
                            /* get bytes into color properties from a pixel. */
                            Color pixelColor = Color.FromArgb(255, currentBytePointer[2],
                                currentBytePointer[1], currentBytePointer[0]);

                            /* An operation requiring the current pixel and the position. */
                            Color processedColor = operation(new Point(column, row), pixelColor);

                            /* set bytes from color properties in a pixel. */
                            currentBytePointer[2] = processedColor.R;
                            currentBytePointer[1] = processedColor.G;
                            currentBytePointer[0] = processedColor.B;

                            /* Go next pixel. */
                            currentBytePointer += 3;
                        }
                        /* Next line (row) uses another stride which is computed as right margin. */
                        currentBytePointer += rightMargin;
                    
                    }
                }
            }
            finally
            {
                /* unlock target.Bits, even when the operation throws. */
                target.UnlockBits(data);
            }
        }
    }
}
