// Stand-in for SigPlusNET, the signature pad's Windows Forms control (namespace Topaz).
// No pad is attached: while the tablet is on, the mouse drawn over the control gives the signature's points.
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Topaz
{
    public class SigPlusNET : Control
    {
        private readonly List<List<Point>> strokes = new List<List<Point>>();
        private int tabletState;
        private int imageXSize = 250;
        private int imageYSize = 75;
        private int penWidth = 1;

        public SigPlusNET()
        {
            BackColor = Color.White;
            DoubleBuffered = true;
        }

        public void SetTabletState(int state)
        {
            tabletState = state;
        }

        public void ClearTablet()
        {
            strokes.Clear();
            Invalidate();
        }

        public int NumberOfTabletPoints()
        {
            int count = 0;
            foreach (List<Point> stroke in strokes) count += stroke.Count;
            return count;
        }

        /// <summary>
        /// SetSigCompressionMode, SetJustifyMode, SetAntiAliasLineScale, SetTabletResolution and
        /// SetImageFileFormat have empty bodies in this stub, so their arguments never affect the
        /// strokes or GetSigImage, whereas in SigPlusNET these settings change how the signature is
        /// stored or rendered.
        /// </summary>
        public void SetSigCompressionMode(int mode)
        {
        }

        public void SetJustifyMode(int mode)
        {
        }

        public void SetImageXSize(int size)
        {
            imageXSize = size;
        }

        public void SetImageYSize(int size)
        {
            imageYSize = size;
        }

        public void SetAntiAliasLineScale(float scale)
        {
        }

        public void SetTabletResolution(int resolution)
        {
        }

        public void SetImagePenWidth(int width)
        {
            penWidth = width;
        }

        public void SetImageFileFormat(int format)
        {
        }

        /// <summary>The strokes drawn so far, scaled from the control to an image of the set size.</summary>
        public Image GetSigImage()
        {
            var bitmap = new Bitmap(imageXSize, imageYSize);
            using (Graphics g = Graphics.FromImage(bitmap))
            using (var pen = new Pen(Color.Black, penWidth))
            {
                g.Clear(Color.White);
                g.SmoothingMode = SmoothingMode.AntiAlias;
                float scaleX = Width > 0 ? (float)imageXSize / Width : 1f;
                float scaleY = Height > 0 ? (float)imageYSize / Height : 1f;
                foreach (List<Point> stroke in strokes)
                {
                    for (int i = 1; i < stroke.Count; i++)
                    {
                        g.DrawLine(pen, stroke[i - 1].X * scaleX, stroke[i - 1].Y * scaleY, stroke[i].X * scaleX, stroke[i].Y * scaleY);
                    }
                }
            }
            return bitmap;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            if (tabletState == 1 && e.Button == MouseButtons.Left) strokes.Add(new List<Point> { e.Location });
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (tabletState == 1 && e.Button == MouseButtons.Left && strokes.Count > 0)
            {
                strokes[strokes.Count - 1].Add(e.Location);
                Invalidate();
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            using (var pen = new Pen(ForeColor, penWidth))
            {
                foreach (List<Point> stroke in strokes)
                {
                    if (stroke.Count > 1) e.Graphics.DrawLines(pen, stroke.ToArray());
                }
            }
        }
    }
}

namespace SigPlusNET
{
    // The program imports this namespace and takes nothing from it.
    internal static class NamespaceMarker
    {
    }
}
