/*
 * Renders one frame of the simulation into a bitmap that stays the picture box's image: a
 * near-black clear, then for each particle its coloured trail and a white disc. Positions are
 * shifted so the camera point passed to draw lands at the box centre. The Graphics object is
 * rebuilt at the end of every frame, so one draw must finish before the next begins.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;

namespace Gravity
{
    class DrawingUnit
    {
        private PictureBox pBox;
        private Bitmap bmp;
        private Graphics g;
        
        public DrawingUnit(PictureBox pBox)
        {
            this.pBox = pBox;
            int w = pBox.Width;
            int h = pBox.Height;
            bmp = new Bitmap(w, h);
            pBox.Image = bmp;
            g = Graphics.FromImage(bmp);

        }

        
        /// <summary>
        /// Screen position is world position minus camera plus half the box size; with a 1022x681
        /// box, camera (100,50) and a particle at (100,50) with radius 6, the disc's corner lands
        /// at (505,334).
        /// </summary>
        public void draw(List<Particle> particles, Point p)
        {
            
                // Clearing first wipes the previous frame, since the same bitmap is drawn over
                // every time.
                drawBlack();

            

            int counter = 0;
            SolidBrush sb = new SolidBrush(Color.Firebrick);
            foreach (Particle particle in particles)
            {
                drawTail(particle, p, g);
                counter++;
                sb.Color = Color.White;
                g.FillEllipse(sb, particle.location.X - particle.radius -p.X + pBox.Width/2,
                                     particle.location.Y - particle.radius - p.Y + pBox.Height/2,
                                     particle.radius * 2, particle.radius * 2);
            }
            sb.Dispose();
            g.Flush(System.Drawing.Drawing2D.FlushIntention.Flush);
            // Disposing here and recreating at the end leaves g ready for the next draw and for
            // drawBlack.
            g.Dispose();
            pBox.Refresh();
            // The Image reference still points at bmp here; only another image is disposed, since
            // bmp stays the box's image.
            if (pBox.Image != bmp) pBox.Image.Dispose();
            pBox.Image = bmp;
            g = Graphics.FromImage(bmp);
        }

        private static Random rand = new Random();
        private void drawTail(Particle particle, Point p, Graphics g)
        {
            // Asking for the full count returns every stored point, newest first, since changeLoc
            // inserts at the front.
            List<PointF> pathPoints = particle.getLocationHistory(particle.locationHistory.Count);
            int width = pBox.Width;
            int length = pathPoints.Count;
            SolidBrush sb = new SolidBrush(Color.Firebrick);

            List<Color> colors = particle.getColorHistory(particle.locationHistory.Count);

            // The colour list is empty until the trail is first trimmed, and then holds 5*(count/5)
            // colours, so only points that have a colour are drawn.
            for (int i = 0; i < length-1 && i < colors.Count; i++)
            {

                Color c = colors[i];
                sb.Color = c;
                g.FillEllipse(sb, pathPoints[i].X - particle.radius - p.X + pBox.Width / 2, 
                    pathPoints[i].Y - particle.radius - p.Y + pBox.Height / 2,
                                     particle.radius * 2, particle.radius * 2);
            }
            sb.Dispose();
        }


        private void drawBlack()
        {
            SolidBrush brush = new SolidBrush(Color.FromArgb(10, 10, 10));
            g.FillRectangle(brush, 0, 0, pBox.Width, pBox.Height);
            brush.Dispose();
        }

    }
}
