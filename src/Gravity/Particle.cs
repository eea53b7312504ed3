/*
 * Holds one body's state for a step-based gravity simulation. Force accumulated elsewhere is
 * divided by mass to change velocity, and velocity is added to location once per step. Both
 * constructors and absorb set mass to three times radiusSquared, so merging adds areas, and a
 * shared static size bounds each trail.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Gravity {
	class Particle
	{
		static Random r = new Random();
		public static int historySize = 0;
		public List<PointF> locationHistory;
		public Color color;
		public PointF velocity;
		public PointF location;
		public PointF force;
		public double radiusSquared;
		public double mass;
		public double radius;

		public void changeLoc() {
			location.X += velocity.X;
			location.Y += velocity.Y;
			// With historySize 2 the list grows to three points, then each step drops the oldest
			// and adds the newest, settling at historySize + 1; with 0 only the latest point is
			// kept.
			if (locationHistory.Count > historySize)
				locationHistory.RemoveAt(0);
			if (locationHistory.Count <= historySize)
				locationHistory.Add(new PointF(location.X, location.Y));
		}

		public void resetForce() {
			force.X = 0; force.Y = 0;
		}

		public void changeVelocity() {
			velocity.X += (float)(force.X / mass);
			velocity.Y += (float)(force.Y / mass);
		}

		public void absorb(Particle p) {
			color = Color.FromArgb((int)((color.R * mass + p.color.R * p.mass) / (mass + p.mass)), (int)((color.G * mass + p.color.G * p.mass) / (mass + p.mass)), (int)((color.B * mass + p.color.B * p.mass) / (mass + p.mass)));
			// Colour and momentum use the old masses, so they must come before radiusSquared and
			// mass change; dividing by the new mass conserves momentum.
			PointF newVel = new PointF((float)(velocity.X * mass + p.velocity.X * p.mass), (float)(velocity.Y * mass + p.velocity.Y * p.mass));
			radiusSquared += p.radiusSquared;
			mass = radiusSquared * 3;
			radius = Math.Sqrt(radiusSquared);
			newVel.X = (float)(newVel.X / mass);
			newVel.Y = (float)(newVel.Y / mass);
			velocity = newVel;
			changeLoc();
		}

		public Particle(float mass, PointF loc) {
			color = Color.FromArgb(r.Next(256), r.Next(256), r.Next(256));
			force = new PointF(0, 0);
			velocity = new PointF(0, 0);
			radiusSquared = (mass) / 3;
			this.mass = mass;
			location = loc;
			radius = Math.Sqrt(radiusSquared);
			locationHistory = new List<PointF>(historySize);
		}

		public Particle(float mass, PointF loc, PointF vel) {
			color = Color.FromArgb(r.Next(256), r.Next(256), r.Next(256));
			force = new PointF(0, 0);
			velocity = vel;
			radiusSquared = (mass) / 3;
			this.mass = mass;
			location = loc;
			radius = Math.Sqrt(radiusSquared);
			locationHistory = new List<PointF>(historySize);
		}
	}
}
