/*
 * Enables visual styles and runs the main window on an STA thread.
 */
using System;
using System.Windows.Forms;

namespace APIViewer
{
  internal static class Program
  {
    [STAThread]
    private static void Main()
    {
      Application.EnableVisualStyles();
      Application.Run(new MainWindow());
    }
  }
}
