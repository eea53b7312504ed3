using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;

namespace Gravity
{
    class World
    {
        /// <summary>
        /// Scales all attraction. Masses and distances are in screen pixels.
        /// </summary>
        private const float gravityConstant = 0.1f;
        public Settings settings;

        private DrawingUnit drawer;
        private List<Particle> particles;

        /// <summary>
        /// The force is spread over x and y in proportion to dx and dy, so that |fx|+|fy| equals
        /// the magnitude. Coincident particles would divide by zero, but the merge test runs first.
        /// </summary>
        private PointF computeForce(Particle particle1, Particle particle2)
        {
            float dx = particle2.location.X - particle1.location.X;
            float dy = particle2.location.Y - particle1.location.Y;

            double Numerator = particle1.mass * particle2.mass * gravityConstant;

            double absoluteForce = Numerator / (dx * dx + dy * dy);

            double multiplier = absoluteForce / (Math.Abs(dx) + Math.Abs(dy));

            PointF force = new PointF();
            force.X = (float)(multiplier * dx);
            force.Y = (float)(multiplier * dy);

            return force;
        }

        public World(PictureBox p, List<Particle> particles)
        {
            settings = Settings.createDefaultSettings();
            drawer = new DrawingUnit(p);
            this.particles = particles;
        }

        public void addParticle(Particle p)
        {
            particles.Add(p);
        }

        private double manhattanDistance(Particle p1, Particle p2)
        {
            // |dx|+|dy|. The merge test uses it; the force law divides by the true squared
            // distance.
            return Math.Abs(p1.location.X - p2.location.X) + Math.Abs(p1.location.Y - p2.location.Y);
        }
        /// <summary>
        /// Forces are accumulated pairwise first and applied afterwards, so every particle sees
        /// positions from the same step.
        /// </summary>
        public void goOneStep()
        {
            //loop that computes and sums up the forces exctend by every particle on every particle
            for (int i = 0; i < particles.Count; i++)
            {
                for (int j = i + 1; j < particles.Count; j++)
                {
                    Particle particle1 = particles[i];
                    Particle particle2 = particles[j];

                    //absorb particle
                    if (manhattanDistance(particle1, particle2) < particle1.radius + particle2.radius)
                    {
                        // Merging removes j from the shared list. The form's particle count and
                        // follow indices see the change.
                        particle1.absorb(particle2);
                        particles.RemoveAt(j);
                        // The next particle has moved into slot j, so j stays for it.
                        j--;
                    }

                    //compute and add forces
                    else
                    {
                        PointF forceAdded = computeForce(particle1, particle2);

                        particle1.force.X += forceAdded.X;
                        particle1.force.Y += forceAdded.Y;

                        // Equal and opposite force on the second particle.
                        particle2.force.X -= forceAdded.X;
                        particle2.force.Y -= forceAdded.Y;
                    }


                }
            }

            //loop that computes every particle's movement based on force exceded on it 
            //also calculates center of all the mass for camera centering
            double sumX = 0, sumY = 0, particleMass = 0;
            foreach (Particle p in particles)
            {
                p.changeVelocity();
                p.changeLoc();

                sumX += p.location.X * p.mass;
                sumY += p.location.Y * p.mass;
                particleMass += p.mass;
                p.resetForce();
            }

            //camera follows the particles' mass center
            if (settings.autoCenterCamera && particleMass > 0)
            {
                // Mass-weighted centre. For example, masses 1 at x=0 and 3 at x=100 give x=75.
                settings.cameraCenter.X = (int)(sumX / particleMass);
                settings.cameraCenter.Y = (int)(sumY / particleMass);
            }

            //camera follows the particle
            if (settings.particleToFolow != null)
            {
                settings.cameraCenter.X = (int)settings.particleToFolow.location.X;
                settings.cameraCenter.Y = (int)settings.particleToFolow.location.Y;
            }

        }

        public void draw()
        {
            drawer.draw(particles, settings.cameraCenter);
        }
    }
}
