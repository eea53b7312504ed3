/*
 * Hosts the form that builds a particle set, hands it to a World and drives that world from a
 * timer. The Create buttons fill the particles list, then start builds the World over that same
 * list and gives it the form's Settings object, so the camera, follow and trace controls change a
 * running simulation directly. Each timer tick advances one step, redraws and updates the
 * counters. Pause and camera reset do nothing until something has been created.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Gravity
{
    public enum CreationType { central, twoCentres, distributed, stationary}
    public partial class GravityProgram : Form
    {
        public static Random r;
        private Point mouseClickPoint;
        private World w;
        private List<Particle> particles;
        private Settings settings;
        private static int[] speed;

        public GravityProgram()
        {
            InitializeComponent();
            r = new Random();
            settings = Settings.createDefaultSettings();
            // Filled in reverse so a higher track bar value gives a shorter interval: speed[0] is
            // 210 and speed[10] is 10, and the starting value 5 gives 110 ms.
            speed = new int[11];
            int left = 10;
            int span = 20;
            for (int i = 0; i < speed.Length; i++)
            {
                speed[speed.Length - i - 1] = left + i * span; 
            }
            setSpeed(SimulSpeedTrackBar.Value);
        }
        private int stepsTaken = 0;

        private void setSpeed(int degree)
        {
            timer1.Interval = speed[degree];
        }
        private void resetCammera()
        {
            // Like pausing, resetting is ignored until something has been created.
            if (w == null) return;
            w.settings.cameraCenter.X = 0; w.settings.cameraCenter.Y = 0;
            w.settings.particleToFolow = null;
            w.settings.autoCenterCamera = false;
        }

        public void start()
        {
            // World's constructor builds default Settings, which resets the shared static trail
            // length to 10; saving and restoring it keeps the user's value. Assigning the form's
            // settings makes the world read the same object the form's handlers change.
            int myPreviousValue = settings.pathLength;
            w = new World(pictureBox1, particles);
            w.settings = settings;
            w.settings.pathLength = myPreviousValue;
            timer1.Enabled = true;
        }

        private void createParticles(int number, CreationType type)
        {
            // Total random mass scales with the count: 10 particles give maxMass 3000. A count of
            // zero throws on this division before particles is touched, and the Create handler
            // catches it, so nothing starts.
            int maxMass = 30000 / number;
            particles = new List<Particle>();
            switch (type)
            {
                case CreationType.distributed:
                    for (int i = 0; i < number; i++)
                    {
                        // Masses run from 1 to maxMass, positions fall inside the picture box and
                        // velocity components run from -10 to 9.
                        particles.Add(new Particle(r.Next(maxMass)+1, 
                           new PointF(r.Next(pictureBox1.Width), r.Next(pictureBox1.Height)),
                           new PointF(r.Next(20) - 10, r.Next(20) - 10)));
                        
                    }
                    break;
                case CreationType.central:
                    // The heavy central particle gets up to 50 times maxMass and starts at rest;
                    // the others get at most a fifth of maxMass.
                    particles.Add(new Particle(r.Next(50*maxMass), 
                                    new PointF(pictureBox1.Width / 2, pictureBox1.Height / 2)));

                    for (int i = 1; i < number; i++)
                    {
                        particles.Add(new Particle(r.Next(maxMass/5)+1,
                           new PointF(r.Next(pictureBox1.Width), r.Next(pictureBox1.Height)),
                           new PointF(r.Next(20) - 10, r.Next(20) - 10)));
                    }
                    break;
                case CreationType.twoCentres:
                    // Two heavy particles start at one third and two thirds of the box diagonal;
                    // the loop begins at 2, so they count towards number.
                    particles.Add(new Particle(r.Next(50 * maxMass),
                        new PointF(pictureBox1.Width / 3, pictureBox1.Height / 3), 
                        new PointF(r.Next(20) - 10, r.Next(20) - 10)));

                    particles.Add(new Particle(r.Next(50 * maxMass),
                        new PointF(2 * pictureBox1.Width / 3, 2 * pictureBox1.Height / 3), 
                        new PointF(r.Next(20) - 10, r.Next(20) - 10)));

                    for (int i = 2; i < number; i++)
                    {
                        particles.Add(new Particle(r.Next(maxMass / 5)+1,
                           new PointF(r.Next(pictureBox1.Width), r.Next(pictureBox1.Height)),
                           new PointF(r.Next(20) - 10, r.Next(20) - 10)));
                    }
                    break;
                case CreationType.stationary:
                    for (int i = 0; i < number; i++)
                    {
                        particles.Add(new Particle(r.Next(maxMass) + 1,
                           new PointF(r.Next(pictureBox1.Width), r.Next(pictureBox1.Height))));
                    }
                    break;
            }
        }
        /// <summary>
        /// Each line holds mass, x, y, vx and vy separated by single spaces. A line that does not
        /// parse throws before particles is replaced, so the previous set is kept and the caller
        /// skips start.
        /// </summary>
        private void createFromFile(String fileURL)
        {
            using (StreamReader sr = new StreamReader(fileURL))
            {
                List<Particle> loaded = new List<Particle>();
                PointF p = new PointF();
                PointF v = new PointF();

                while(!sr.EndOfStream)
                {
                    p = new PointF();
                    v = new PointF();
                    float m;
                    String[] data = sr.ReadLine().Split(' ');
                    m = float.Parse(data[0]);
                    p.X = float.Parse(data[1]);
                    p.Y = float.Parse(data[2]);
                    v.X = float.Parse(data[3]);
                    v.Y = float.Parse(data[4]);
                    loaded.Add(new Particle(m, p, v));
                }
                particles = loaded;
            }
        }
        /// <summary>
        /// Runs only after start has set w. The count label reads the list the world merges in
        /// place, so it drops as particles merge.
        /// </summary>
        private void timer1_Tick(object sender, EventArgs e)
        {
            stepsTaken++;
            w.goOneStep();
            w.draw();
            particlesLabel.Text = particles.Count.ToString();
            stepsLabel.Text = stepsTaken.ToString();
            pictureBox1.Refresh();
        }

        private void PauseButton_Click(object sender, EventArgs e)
        {
            if (w == null) return;
            timer1.Enabled = !timer1.Enabled;
        }

        private void SimulSpeedTrackBar_ValueChanged(object sender, EventArgs e)
        {
            setSpeed(SimulSpeedTrackBar.Value);
        }

        private void TracesLengthTextBox_TextChanged(object sender, EventArgs e)
        {
            try
            {
                // Non-numeric text is ignored; a valid value takes effect at once, since it sets
                // the static trail length shared by every particle.
                int len = int.Parse(TracesLengthTextBox.Text);
                settings.pathLength = len;

            }
            catch (Exception) { }
        }

        private void FollowPartileButton_Click(object sender, EventArgs e)
        {
            try
            {
                // Before anything is created, particles is null and the exception is swallowed.
                // Indices refer to the current list, so they shift as particles merge.
                int particleNumber = int.Parse(FollowedParticleTextBox.Text);
                if (particleNumber >= 0 && particleNumber < particles.Count)
                    settings.particleToFolow = particles[particleNumber];

            }catch(Exception){}
        }

        private void ResetCameraButton_Click(object sender, EventArgs e)
        {
            resetCammera();
        }

        private void autoCenterCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // Turning auto-centre on clears the followed particle, because World applies the
            // follow target after the mass centre and would override it.
            if (autoCenterCheckBox.Checked) { settings.particleToFolow = null; }
            settings.autoCenterCamera = autoCenterCheckBox.Checked;
        }

        private void CreateFileTextBox_Click(object sender, EventArgs e)
        {
            openFileDialog.ShowDialog();
        }

        private void openFileDialog_FileOk(object sender, CancelEventArgs e)
        {
            CreateFileTextBox.Text = openFileDialog.FileName;
        }

        private void CreateFromFileButton_Click(object sender, EventArgs e)
        {
            try
            {
                createFromFile(CreateFileTextBox.Text);
                start();
            }
            catch (Exception) { }
        }

        private void CreateButton_Click(object sender, EventArgs e)
        {
            try
            {
                int particlesNumber = int.Parse(ParticlesToCreateTextBox.Text);
                CreationType type = parseType(CreationTypeComboBox.Text);
                createParticles(particlesNumber, type);
                start();
            }
            catch (Exception) { }
        }

        private CreationType parseType(string p)
        {
            switch (p)
            {
                case "Stationary": return CreationType.stationary;
                case "Distributed": return CreationType.distributed;
                case "Two centres": return CreationType.twoCentres;
                case "Central": return CreationType.central;
                default: return CreationType.central;
            }
        }

        /// <summary>
        /// Stores the drag origin; MouseMove measures each offset from here, not from the last
        /// move.
        /// </summary>
        private void pictureBox1_MouseDown(object sender, MouseEventArgs e)
        {
            mouseClickPoint = e.Location;
        }

        private void pictureBox1_MouseMove(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                Point translateBy = new Point(e.Location.X - mouseClickPoint.X, e.Location.Y - mouseClickPoint.Y);
                // Each move event subtracts the whole offset from the press point divided by 50,
                // truncated: a 120 px drag moves the camera 2 units per event, and a drag under 50
                // px moves nothing.
                settings.cameraCenter.X -= translateBy.X/50;
                settings.cameraCenter.Y -= translateBy.Y/50;
            }
        }
    }
}
