/*
 * Drives a real MainWindow end to end. After clearing the stored values it opens the Visual Basic
 * sample, converts two names from each table, opens the XML sample, and changes two options. It
 * then checks that a failed open keeps the old lists and that a second window restores the last
 * file and options.
 */
using System.Linq;
using Microsoft.Win32;
using System.Windows.Forms;
using Xunit;

namespace APIViewer.Tests
{
  public class MainWindowTests
  {
    /// <summary>
    /// Selecting the table fills the names through SelectedIndexChanged. The returned text is the
    /// whole accumulated output, so callers check it with Contains or EndsWith.
    /// </summary>
    private static string AddTwo(MainWindow window, string table)
    {
      window._tables.SelectedItem = table;
      window._names.SetSelected(0, true);
      window._names.SetSelected(1, true);
      window._add.PerformClick();
      return window._output.Text;
    }

    [Fact]
    public void WindowConvertsChosenDeclarationsWithTheKeptOptions()
    {
      using (RegistryKey _key = Application.UserAppDataRegistry)
      {
        // Every value under the per-user application registry key is deleted before the default
        // option values are checked.
        foreach (string _value in _key.GetValueNames())
          _key.DeleteValue(_value);
      }
      Settings _settings = new Settings();
      Assert.True(_settings.ImportFunction && _settings.AutoFormat && _settings.SmartPrefixes && _settings.UseFN_LoadDLL);
      Assert.False(_settings.UNICODE);

      string _xmlFile = FileIOTests.WriteFile(".xml", FileIOTests.XmlFile);
      using (MainWindow _window = new MainWindow())
      {
        _window.Show();
        Assert.Contains("BBC BASIC for Windows 1.31a", _window.Text);

        _window.OpenFile(FileIOTests.WriteFile(".txt", FileIOTests.VisualBasicFile));
        Assert.Contains("WM_USER = &400\r\nWM_APP = &8000\r\n", AddTwo(_window, "Constants"));
        Assert.Contains("DIM SIZE{ \\\r\n\\    cx% \\ int32\r\n\\    }\r\n", AddTwo(_window, "Types"));
        Assert.Contains("REM SHAPES\r\n  Round = 0\r\n", AddTwo(_window, "Enumerations"));
        // With UseFN_LoadDLL on by default, the Sub is called through the handle that FN_LoadDLL
        // returns.
        Assert.Contains("DoItA = FN_LoadDLL(\"mylib.dll\", \"DoItA\")\r\nSYS DoItA, n%, \\", AddTwo(_window, "Subroutines"));
        Assert.Contains("SYS \"GetWindowRect\", hwnd%, \\\r\n\\    Rect{} TO ret%:REM RECT", AddTwo(_window, "Functions"));

        _window.OpenFile(_xmlFile);
        Assert.EndsWith("DIM POINTAPI{ \\\r\n\\    x%, \\ int32\r\n\\    y% \\ int32\r\n\\    }\r\nDIM SIZE{ \\\r\n\\    cx% \\ int32\r\n\\    }\r\n",
          AddTwo(_window, "Types"));
        Assert.EndsWith("SYS \"MessageBoxA\", hwnd%, \\\r\n\\    Text$, \\\r\n\\    Caption$, \\\r\n\\    wType% TO ret%\r\n\r\n",
          AddTwo(_window, "Functions"));

        // Setting Checked raises CheckedChanged, which saves the options, so a fresh Settings
        // reads the new values back.
        _window._autoFormat.Checked = false;
        _window._unicode.Checked = true;
        _settings = new Settings();
        Assert.False(_settings.AutoFormat);
        Assert.True(_settings.UNICODE && _settings.ImportFunction);
        Assert.Contains("DIM _TEST{ Param1%, Param2%, Param3%, Param4% }", _window._preview.Text);
        // With UNICODE set, the aliased function calls the W name, and with AutoFormat off its
        // parameters stay on one line.
        Assert.EndsWith("SYS \"MessageBoxW\", hwnd%, Text$, Caption$, wType% TO ret%\r\n\r\n", AddTwo(_window, "Functions"));

        _window.OpenFile(FileIOTests.WriteFile(".apv", "<APV/>"));
        Assert.Equal("Unsupported file type", _window._status.Text);
        // The failed open leaves the two XML functions listed.
        Assert.Equal(2, _window._names.Items.Count);
      }

      using (MainWindow _window = new MainWindow())
      {
        Assert.Equal(_xmlFile, _window._status.Text);
        Assert.Equal(new object[] { "Constants", "Types", "Functions" }, _window._tables.Items.Cast<object>());
        Assert.False(_window._autoFormat.Checked);
      }
    }
  }
}
