/*
 * Renders particles into a bitmap sized to a PictureBox, keeping the view centred on a given
 * centroid. Each draw clears the bitmap, paints every particle and its trail, then overlays axis
 * marks. All positions go through one shift: world coordinate minus centroid plus half the view
 * size.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Gravity {
	class DrawingUnit {

		int sizeX, sizeY;
		Graphics g;
		Brush b = new SolidBrush(Color.Black);
		Point center;
		int axisMarkLength = 10;
		Pen axisPen = new Pen(new SolidBrush(Color.Black));
		Font axisFont = new Font("Arial", 10);

		public DrawingUnit(PictureBox pictureBox) {
			sizeX = pictureBox.Width;
			sizeY = pictureBox.Height;
			pictureBox.Image = new Bitmap(sizeX, sizeY);
			g = Graphics.FromImage(pictureBox.Image);
			center = new Point(sizeX / 2, sizeY / 2);
		}

		public void draw(List<Particle> particles, Point centroid) {
			g.Clear(Color.White);
			// Setting the centroid here makes the per-particle shift put this point in the middle
			// of the bitmap.
			center = centroid;
			// draw each particle
			foreach (Particle particle in particles)
				draw(particle);
			drawAxis(centroid);
		}

		private void drawAxis(Point centroid) {
			//H
			int min = centroid.X - sizeX / 2;
			int max = min + sizeX;
			// Integer division truncates toward zero, so a left edge of 250 puts the first mark at
			// 200, drawn at -50 off screen, while -250 puts it at -200, at x = 50.
			double val = (min / 100) * 100;
			while (val <= max) {
				int loc = (int)val - min;
				g.DrawLine(axisPen, loc, 0, loc, axisMarkLength);
				g.DrawString(val.ToString(), axisFont, Brushes.Black, loc, 0);
				val += 100;
			}
			//V
			min = centroid.Y - sizeY / 2;
			max = min + sizeY;
			val = (min / 100) * 100;
			while (val <= max) {
				int loc = (int)val - min;
				g.DrawLine(axisPen, 0, loc, axisMarkLength, loc);
				g.DrawString(val.ToString(), axisFont, Brushes.Black, 0, loc);
				val += 100;
			}

		}

		private void draw(Particle particle) {
			b.Dispose();
			b = new SolidBrush(particle.color);
			// subtract radius so that ball is drawn centered
			PointF loc = new PointF((float)(particle.location.X - particle.radius - center.X + sizeX / 2), (float)(particle.location.Y - particle.radius - center.Y + sizeY / 2));
			g.FillEllipse(b, loc.X, loc.Y, (float)(particle.radius * 2), (float)(particle.radius * 2));
			// A trail needs two stored points; each segment joins consecutive history points in
			// the particle's colour.
			if (particle.locationHistory.Count > 1) {
				using (Pen pen = new Pen(b))
				for (int i = 0; i < particle.locationHistory.Count - 1; i++) {
					g.DrawLine(pen, particle.locationHistory[i].X - center.X + sizeX / 2, particle.locationHistory[i].Y - center.Y + sizeY / 2, particle.locationHistory[i + 1].X - center.X + sizeX / 2, particle.locationHistory[i + 1].Y - center.Y + sizeY / 2);
				}
			}
		}
	}
}
