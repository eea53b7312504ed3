/*
 * Starts the gravity simulation form on a single-threaded apartment thread.
 */
using System;
using System.Windows.Forms;

namespace Gravity
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new GravityProgram());
        }
    }
}
