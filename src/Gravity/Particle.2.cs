/*
 * Holds one body's mass, radius, position, velocity and accumulated force, plus a trail of past
 * positions with a matching colour list. Each step the caller adds forces, then calls
 * changeVelocity, changeLoc and resetForce in that order; changeLoc records the trail and rebuilds
 * the colours once it grows past historySize.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Gravity
{
    class Particle
    {
        #region Fields

        public PointF force;
        public float mass, radius;
        public PointF location;
        internal PointF velocity;
        public List<PointF> locationHistory;
        private List<Color> colorHistory;

        /// <summary>
        /// Radius is that of a sphere of this mass at this density: mass 1000 gives about 6.2.
        /// </summary>
        private const double specificDensity = 1;
        /// <summary>
        /// Shared by every particle and set through Settings.pathLength.
        /// </summary>
        public static int historySize;

        #endregion

        public Particle(float mass, PointF location)
        {
            this.mass = mass;
            this.radius = (float)Math.Pow((3*mass)/(4*Math.PI*specificDensity), 1/3d);
            this.location = location;
            this.force = new PointF(0, 0);
            velocity = new PointF(0, 0);
            locationHistory = new List<PointF>();
            colorHistory = new List<Color>();
        }

        public Particle(float mass, PointF location, PointF velocity)
        {
            this.mass = mass;
            this.radius = (float)Math.Pow((3 * mass) / (4 * Math.PI * specificDensity), 1 / 3d);
            this.location = location;
            this.force = new PointF(0, 0);
            this.velocity = velocity;
            locationHistory = new List<PointF>();
            colorHistory = new List<Color>();
        }

        private Particle(float mass, float radius, PointF location, PointF force, PointF velocity)
        {
            this.mass = mass;
            this.radius = radius;
            this.location = location;
            this.force = force;
            this.velocity = velocity;

            locationHistory = new List<PointF>();
            colorHistory = new List<Color>();
        }

        /// <summary>
        /// Only mass and radius grow; the surviving particle keeps its own location and velocity.
        /// </summary>
        public void absorb(Particle p)
        {
            mass += p.mass;
            radius = (float)Math.Pow((3 * mass) / (4 * Math.PI * specificDensity), 1 / 3d);
        }

        public void changeLoc()
        {
            // The previous position goes to the front, so index 0 of the trail is always the most
            // recent.
            locationHistory.Insert(0, location);
            location.X += velocity.X;
            location.Y += velocity.Y;
            
            addColor();
        }
        internal void addColor()
        {
            // Trims one point per call, so after historySize is lowered the trail shortens by one
            // point per step rather than at once.
            if (locationHistory.Count > historySize)
            {
                locationHistory.RemoveAt(locationHistory.Count - 1);
                // Each band's steps are divided by the band length, count/5, so every band runs its
                // full range whatever the trail length.
                int band = locationHistory.Count / 5;
                colorHistory = computeColors(band, band, band, band, locationHistory.Count);
            }
        }

        private List<Color> computeColors(int divident1, int divident2, int divident3, int divident4, int arraySize)
        {

            List<Color> colorSpectre = new List<Color>();
            // With fewer than 5 points the band length is 0 and no colours are made, so the
            // dividends are never zero when used. With 50 points each of the 5 bands has 10
            // colours; in band 1 the last colour has red 60 and green 160.
            int divider = locationHistory.Count / 5;

            for (int i = 1; i <= 5; i++)
            {
                for (int j = 0; j < divider; j++)
                {
                    switch(i)
                    {
                        case (1):   //mix blue-green
                            colorSpectre.Add(Color.FromArgb(1, 60 * (j + 1) / divident1,
                                                            255 - 95 * (j + 1) / divident1, 255));
                            break;

                        case (2):   //green
                            colorSpectre.Add(Color.FromArgb(1, 60 * (j + 1) / divident1, 255, 160));
                            break;

                        case (3):   //yellow-green
                            colorSpectre.Add(Color.FromArgb(1, 255 - (50* (j + 1) / divident2),
                                                            255, 160 - 100 * (j + 1) / divident2));
                            break;

                        case (4):   //red-yellow
                            colorSpectre.Add(Color.FromArgb(1, 255 - 170 * (j + 1) / divident3,
                                                            255 - 225 * (j + 1) / divident3, 60));
                            break;
                        case (5):   //red
                            colorSpectre.Add(Color.FromArgb(1, 85 - 55*(j + 1) / divident4,
                                                            30, 60 - 30 * (j + 1) / divident4));
                            break;
                    }
                }
            }
            return colorSpectre;
        }

        public void generateRandomColor()
        {
        }


        public void addForce(PointF force)
        {
            this.force.X += force.X;
            this.force.Y += force.Y;
        }

        public void changeVelocity()
        {
            // Velocity gains force divided by mass once per step, so the summed force must be
            // reset before the next step's sums.
            this.velocity.X +=  this.force.X / mass;
            this.velocity.Y +=  this.force.Y / mass;
        }

        public void resetForce()
        {
            force.X = 0; force.Y = 0;
        }

        public void printLoaction()
        {
           Console.WriteLine("Particle at " + location);
        }

        public List<PointF> getLocationHistory(int size)
        {
            // A size larger than the list returns the list itself; otherwise the newest size
            // points are returned.
            if (locationHistory.Count < size) return locationHistory;
            else return locationHistory.GetRange(0, size);
        }

        public List<Color> getColorHistory(int size)
        {
            // Same rule as the location history, applied to the colour list.
            if (colorHistory.Count < size) return colorHistory;
            else return colorHistory.GetRange(0, size);
        }

    }
}
