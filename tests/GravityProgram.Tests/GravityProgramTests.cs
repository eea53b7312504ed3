/*
 * Exercises the gravity form end to end. Each test creates a form, fills its private text boxes
 * and combo box, presses its buttons, and reads its private fields back through reflection.
 * Simulation steps come from raising the form's timer tick directly, so Steps runs exactly that
 * many updates with no message loop or waiting. The tests cover particle creation, file loading,
 * pausing, speed, trail length and camera control. The last test drives the World physics on its
 * own. Test parallelization is off for the assembly, so the tests run one after another.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Gravity;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Drives the form through its own controls and event wiring; the timer's Tick is raised one step
/// at a time.
/// </summary>
internal sealed class Screen : IDisposable
{
    /// <summary>
    /// Each Screen builds and shows a new form, and Dispose releases it at the end of the test's
    /// using block.
    /// </summary>
    public readonly GravityProgram Form = new GravityProgram();

    public Screen() { Form.Show(); }

    /// <summary>
    /// Reads a private instance field by its exact name. A misspelled name makes GetField return
    /// null, and the call then fails.
    /// </summary>
    public T Get<T>(string field) =>
        (T)typeof(GravityProgram).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form);

    public void Click(string button) => Get<Button>(button).PerformClick();

    public void Type(string box, string text) => Get<TextBox>(box).Text = text;

    public List<Particle> Particles => Get<List<Particle>>("particles");

    public Settings Settings => Get<Settings>("settings");

    public void Steps(int n)
    {
        // OnTick is protected on the Forms timer, so it is reached through reflection. Each
        // invocation raises Tick synchronously, which runs one simulation step.
        MethodInfo tick = typeof(Timer).GetMethod("OnTick", BindingFlags.NonPublic | BindingFlags.Instance);
        for (int i = 0; i < n; i++) tick.Invoke(Get<Timer>("timer1"), new object[] { EventArgs.Empty });
    }

    /// <summary>
    /// Writes the given lines to a new temporary file and returns its path for the form's file text
    /// box.
    /// </summary>
    public string File(params string[] lines)
    {
        string path = Path.GetTempFileName();
        System.IO.File.WriteAllLines(path, lines);
        return path;
    }

    public void Dispose() { Form.Dispose(); }
}

public class GravityProgramTests
{
    [Fact]
    public void OpensWithTheControlPanel()
    {
        using (var s = new Screen())
        {
            var groups = s.Get<Panel>("controlPanel").Controls.OfType<GroupBox>().Select(g => g.Text);
            Assert.Equal(new[] { "Create new:", "Simulation options", "Camera options", "Status" }, groups);
            Assert.True(s.Get<PictureBox>("pictureBox1").Visible);
        }
    }

    /// <summary>
    /// Each creation type is run with the same count and the same checks.
    /// </summary>
    [Theory]
    [InlineData("Central")]
    [InlineData("Two centres")]
    [InlineData("Distributed")]
    [InlineData("Stationary")]
    public void CreateRunsParticlesWithTrailsAndCounts(string type)
    {
        using (var s = new Screen())
        {
            s.Type("ParticlesToCreateTextBox", "30");
            s.Get<ComboBox>("CreationTypeComboBox").Text = type;
            s.Click("CreateButton");
            Assert.Equal(30, s.Particles.Count);
            Assert.True(s.Get<Timer>("timer1").Enabled);

            // After 20 ticks the step label reads 20, the particle label matches the list, the
            // count may only have fallen from 30, and every trail holds 11 points.
            s.Steps(20);
            Assert.Equal("20", s.Get<Label>("stepsLabel").Text);
            Assert.Equal(s.Particles.Count.ToString(), s.Get<Label>("particlesLabel").Text);
            Assert.True(s.Particles.Count <= 30);
            Assert.All(s.Particles, p => Assert.Equal(11, p.locationHistory.Count));

            // Samples every second pixel in both directions. Many distinct colours, with white and
            // black among them, show that something beyond the background was drawn.
            var bmp = (Bitmap)s.Get<PictureBox>("pictureBox1").Image;
            var colours = new HashSet<int>();
            for (int y = 0; y < bmp.Height; y += 2)
                for (int x = 0; x < bmp.Width; x += 2)
                    colours.Add(bmp.GetPixel(x, y).ToArgb());
            Assert.True(colours.Count > 5, "particles, trails and axis labels on white");
            Assert.Contains(Color.White.ToArgb(), colours);
            Assert.Contains(Color.Black.ToArgb(), colours);

            // A count that is not a number, or 0, changes nothing.
            var running = s.Particles;
            foreach (string bad in new[] { "many", "0" })
            {
                s.Type("ParticlesToCreateTextBox", bad);
                s.Click("CreateButton");
                // Assert.Same checks the list's identity, so a rejected count must leave the
                // running list object in place.
                Assert.Same(running, s.Particles);
            }
        }
    }

    [Fact]
    public void UnknownCreationTypeFallsBackToCentral()
    {
        using (var s = new Screen())
        {
            // An unrecognised type name still creates particles. The first particle sits at the
            // integer middle of the picture box with zero velocity.
            s.Get<ComboBox>("CreationTypeComboBox").Text = "Spiral";
            s.Click("CreateButton");
            var box = s.Get<PictureBox>("pictureBox1");
            Assert.Equal(new PointF(box.Width / 2, box.Height / 2), s.Particles[0].location);
            Assert.Equal(new PointF(0, 0), s.Particles[0].velocity);
        }
    }

    [Fact]
    public void CreateFromFileLoadsLinesAndIgnoresABadFile()
    {
        using (var s = new Screen())
        {
            // Each line is read as mass, x, y, x velocity and y velocity, in that order, as the
            // asserts on the first particle show.
            s.Type("CreateFileTextBox", s.File("1200 100 100 2 -0.5", "300 140 100 0 0"));
            s.Click("CreateFromFileButton");
            Assert.Equal(2, s.Particles.Count);
            var first = s.Particles[0];
            Assert.Equal(1200, first.mass);
            Assert.Equal(new PointF(100, 100), first.location);
            Assert.Equal(new PointF(2, -0.5f), first.velocity);

            // 40 px apart with radii 20 and 10: the first closes in, both attract and they merge.
            s.Steps(10);
            Assert.Single(s.Particles);
            Assert.Equal("1", s.Get<Label>("particlesLabel").Text);

            var running = s.Particles;
            // The second line holds only three numbers. The whole file is rejected even though its
            // first line is valid, and the running list stays.
            s.Type("CreateFileTextBox", s.File("1 2 3 4 5", "1 2 3"));
            s.Click("CreateFromFileButton");
            Assert.Same(running, s.Particles);
        }
    }

    [Fact]
    public void PauseSpeedAndTraceLength()
    {
        using (var s = new Screen())
        {
            var timer = s.Get<Timer>("timer1");
            // Pausing before anything is created leaves the timer off. After Create, each press
            // toggles it.
            s.Click("PauseButton");
            Assert.False(timer.Enabled);

            s.Click("CreateButton");
            s.Click("PauseButton");
            Assert.False(timer.Enabled);
            s.Click("PauseButton");
            Assert.True(timer.Enabled);

            var speed = s.Get<TrackBar>("SimulSpeedTrackBar");
            // The three readings fit an interval of 210 − 20 × the track bar value, with the bar
            // starting at 5.
            Assert.Equal(110, timer.Interval);
            speed.Value = 0;
            Assert.Equal(210, timer.Interval);
            speed.Value = 10;
            Assert.Equal(10, timer.Interval);

            // The text box is applied on text change, with no button press. The non-numeric value
            // that follows is ignored and leaves 3.
            s.Type("TracesLengthTextBox", "3");
            s.Type("TracesLengthTextBox", "long");
            Assert.Equal(3, s.Settings.pathLength);
            s.Steps(6);
            // A trail holds one more point than the trace length: 4 points for a length of 3.
            Assert.All(s.Particles, p => Assert.Equal(4, p.locationHistory.Count));
        }
    }

    [Fact]
    public void CameraCentresFollowsResetsAndPans()
    {
        using (var s = new Screen())
        {
            // Reset before anything is created changes nothing.
            s.Click("ResetCameraButton");
            s.Type("CreateFileTextBox", s.File("1000 0 0 0 0", "3000 400 0 0 0"));
            s.Click("CreateFromFileButton");
            s.Steps(1);
            var p = s.Particles;
            // The camera centres on the mass-weighted x of the two particles, truncated to an int.
            // Their masses total 4000, so the 400 px particle pulls the centre three quarters of
            // the way toward it.
            Assert.Equal((int)((p[0].location.X * p[0].mass + p[1].location.X * p[1].mass) / 4000), s.Settings.cameraCenter.X);

            // Index 7 is out of range for two particles, so no particle is followed. Index 1 is
            // zero-based and picks the 3000-mass particle.
            s.Type("FollowedParticleTextBox", "7");
            s.Click("FollowPartileButton");
            Assert.Null(s.Settings.particleToFolow);
            s.Type("FollowedParticleTextBox", "1");
            s.Click("FollowPartileButton");
            s.Steps(1);
            Assert.Equal(new Point((int)p[1].location.X, (int)p[1].location.Y), s.Settings.cameraCenter);

            // Reset puts the centre at the origin and turns automatic centring off, so later steps
            // do not move it.
            s.Click("ResetCameraButton");
            s.Steps(1);
            Assert.Equal(new Point(0, 0), s.Settings.cameraCenter);
            Assert.False(s.Settings.autoCenterCamera);

            var box = s.Get<PictureBox>("pictureBox1");
            var down = typeof(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic | BindingFlags.Instance);
            var move = typeof(Control).GetMethod("OnMouseMove", BindingFlags.NonPublic | BindingFlags.Instance);
            // Dragging by +120, −60 pixels moves the centre to (−2, 1), opposite to the drag and
            // at a much smaller scale.
            down.Invoke(box, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0) });
            move.Invoke(box, new object[] { new MouseEventArgs(MouseButtons.Left, 0, 220, 40, 0) });
            Assert.Equal(new Point(-2, 1), s.Settings.cameraCenter);
        }
    }

    [Fact]
    public void WorldPullsPairsEquallyAndMergesKeepingMomentumAndMixingColour()
    {
        // World needs only a picture box and a particle list, so the physics is stepped here
        // without the form.
        var box = new PictureBox { Width = 200, Height = 100 };
        var a = new Particle(300, new PointF(0, 0));
        var b = new Particle(300, new PointF(100, 0), new PointF(0, 2));
        new World(box, new List<Particle> { a, b }).goOneStep();
        // 300 * 300 * 0.1 / 100² = 0.9 along x, so each gains 0.9 / 300 = 0.003 toward the other.
        Assert.Equal(new PointF(0.003f, 0), a.velocity);
        Assert.Equal(new PointF(-0.003f, 2), b.velocity);

        // c sits 10 px from a, close enough to merge in one step. The assert on both shows that a
        // survives and c is removed from the list.
        var c = new Particle(900, new PointF(10, 0), new PointF(1, 1));
        a.velocity = new PointF(0, 0);
        a.color = Color.FromArgb(255, 0, 0);
        c.color = Color.FromArgb(0, 0, 255);
        var both = new List<Particle> { a, c };
        var w = new World(box, both);
        w.goOneStep();
        Assert.Equal(new List<Particle> { a }, both);
        Assert.Equal(1200, a.mass, 6);
        // Momentum is kept: (300·0 + 900·1) / 1200 = 0.75 on each axis.
        Assert.Equal(new PointF(0.75f, 0.75f), a.velocity);
        // Colour is mass-weighted and truncated: red 255 × 300 / 1200 = 63.75 → 63, blue 255 × 900
        // / 1200 = 191.25 → 191.
        Assert.Equal(Color.FromArgb(63, 0, 191), a.color);
        // With one particle left, the mass-weighted camera centre is that particle's truncated
        // location.
        Assert.Equal(new Point((int)a.location.X, (int)a.location.Y), w.settings.cameraCenter);
    }
}
