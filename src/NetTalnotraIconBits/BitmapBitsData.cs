using System;
using System.Drawing;

namespace Net.Talnotra.Icon
{
    /// <summary>
    /// A data structure of <see cref="BitmapBits"/> class.
    /// </summary>
    public class BitmapBitsData
    {
        internal Color[,] data;
        internal Boolean dataChanged = false;

        internal BitmapBitsData(int width, int height)
        {
            data = new Color[width, height];
        }

        /// <summary>
        /// An indexer of <see cref="BitmapBitsData"/> that are an access provider to a pixel on Bitmap.
        /// 
        /// This is a modified read-write version of Color Bitmap.GetPixel(int x, int y) and 
        /// void Bitmap.SetPixel(int x, int y, Color color). Without its bit copy optimization 
        /// in the constructor, this class only reads or writes pixel in its copy
        /// on the memory.
        /// </summary>
        public Color this[int x, int y]
        {
            get
            {
                return data[x, y];
            }
            set
            {
                data[x,y] = value;
                dataChanged = true;
            }
        }
    }
}
