/*
 * Camera and trail options shared by form and world. pathLength stores nothing itself but reads
 * and writes static Particle.historySize, so each new Settings resets every trail length to 10.
 */
using System.Drawing;

namespace Gravity
{
    class Settings
    {
        public bool autoCenterCamera;
        public Point cameraCenter;
        public int pathLength {
            get { return Particle.historySize;}
            set { Particle.historySize = value; } 
        }
        public Particle particleToFolow;

        public Settings()
        {
            autoCenterCamera = true;
            cameraCenter = new Point(0, 0);
            pathLength = 10;
        }

        public static Settings createDefaultSettings()
        {
            return new Settings();
        }
    }
}
