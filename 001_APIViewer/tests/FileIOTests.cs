/*
 * Checks what FileIO.Load builds from a Visual Basic declaration file and from an XML file,
 * comparing each table row by row, and that it throws for the APV and Unknown types. Each test
 * writes its sample text to a fresh temporary file and flattens the resulting rows to "Name|data"
 * strings.
 */
using System;
using System.Data;
using System.IO;
using Xunit;

namespace APIViewer.Tests
{
  public class FileIOTests
  {
    /// <summary>
    /// The sample mixes Public, Private and bare declarations with a comment line, a blank line and
    /// trailing comments. The asserts show that constants lose a trailing comment but keep an As
    /// clause in the name.
    /// </summary>
    internal const string VisualBasicFile =
      "' Sample API declarations\n" +
      "Public Const WM_USER = &H400 ' first user message\n" +
      "Const WM_APP As Long = &H8000\n" +
      "\n" +
      "Public Type POINTAPI\n" +
      "    x As Long\n" +
      "    y As Long\n" +
      "End Type\n" +
      "Private Type SIZE\n" +
      "    cx As Long\n" +
      "End Type\n" +
      "Public Enum COLORS\n" +
      "    Red = &H1 ' note\n" +
      "    Green = 2\n" +
      "End Enum\n" +
      "Enum SHAPES\n" +
      "    Round = 0\n" +
      "End Enum\n" +
      "Public Declare Sub Sleep Lib \"kernel32\" (ByVal dwMilliseconds As Long)\n" +
      "Declare Sub DoIt Lib \"mylib\" Alias \"DoItA\" (ByVal n As Integer, ByVal f As Single, ByVal d As Double, ByVal c As Currency)\n" +
      "Declare Function MessageBox Lib \"user32\" Alias \"MessageBoxA\" (ByVal hwnd As Long, ByVal lpText As String, ByVal lpCaption As String, ByVal wType As Long) As Long\n" +
      "Public Declare Function GetWindowRect Lib \"user32\" (ByVal hwnd As Long, lpRect As RECT) As Long\n";

    /// <summary>
    /// Each child element's name is a table, its Name attribute the row name and its text the data,
    /// with &amp;amp; read back as &amp;.
    /// </summary>
    internal const string XmlFile =
      "<APIViewer>\n" +
      "  <Constants Name=\"WM_USER\">&amp;H400</Constants>\n" +
      "  <Constants Name=\"WM_APP\">&amp;H8000</Constants>\n" +
      "  <Types Name=\"POINTAPI\">    x As Long\n    y As Long</Types>\n" +
      "  <Types Name=\"SIZE\">    cx As Long</Types>\n" +
      "  <Functions Name=\"GetTickCount\">\"kernel32\" ()&amp;</Functions>\n" +
      "  <Functions Name=\"MessageBox\">\"user32\" Alias \"MessageBoxA\" (hwnd&amp;, lpText As String, lpCaption As String, wType&amp;)&amp;</Functions>\n" +
      "</APIViewer>\n";

    internal static string WriteFile(string extension, string text)
    {
      // The "N" GUID form gives each call its own file name in the temp folder.
      string _path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);
      File.WriteAllText(_path, text);
      return _path;
    }

    private static string[] Rows(DataSet set, string table)
    {
      DataTable _table = set.Tables[table];
      string[] _rows = new string[_table.Rows.Count];
      for (int i = 0; i < _rows.Length; i++)
        _rows[i] = _table.Rows[i]["Name"] + "|" + _table.Rows[i]["data"];
      return _rows;
    }

    [Fact]
    public void LoadVisualBasicGivesOneTablePerKind()
    {
      DataSet _set = new FileIO().Load(WriteFile(".txt", VisualBasicFile), FileIO.FileType.VisualBasic);

      Assert.Equal(new[] { "WM_USER|&H400", "WM_APP As Long|&H8000" }, Rows(_set, "Constants"));
      // Body lines are joined with CRLF even though the sample uses LF, and enum bodies keep their
      // own comments.
      Assert.Equal(new[] { "POINTAPI|    x As Long\r\n    y As Long", "SIZE|    cx As Long" }, Rows(_set, "Types"));
      Assert.Equal(new[] { "COLORS|    Red = &H1 ' note\r\n    Green = 2", "SHAPES|    Round = 0" }, Rows(_set, "Enumerations"));
      // Declares lose Public and ByVal. Long, Integer, Single, Double and Currency parameters
      // shrink to the suffixes &, %, !, # and @, while String and user types keep their As clause,
      // and a Long return becomes a trailing &.
      Assert.Equal(new[] { "Sleep|\"kernel32\" (dwMilliseconds&)", "DoIt|\"mylib\" Alias \"DoItA\" (n%, f!, d#, c@)" },
        Rows(_set, "Subroutines"));
      Assert.Equal(new[] { "MessageBox|\"user32\" Alias \"MessageBoxA\" (hwnd&, lpText As String, lpCaption As String, wType&)&",
        "GetWindowRect|\"user32\" (hwnd&, lpRect As RECT)&" }, Rows(_set, "Functions"));
    }

    [Fact]
    public void LoadXmlPutsElementTextIntoData()
    {
      DataSet _set = new FileIO().Load(WriteFile(".xml", XmlFile), FileIO.FileType.Xml);

      Assert.Equal(new[] { "WM_USER|&H400", "WM_APP|&H8000" }, Rows(_set, "Constants"));
      // Unlike the Visual Basic reader's output, element text keeps its LF line ends. MainWindow
      // widens them before calling the plug-in.
      Assert.Equal(new[] { "POINTAPI|    x As Long\n    y As Long", "SIZE|    cx As Long" }, Rows(_set, "Types"));
      Assert.Equal(new[] { "GetTickCount|\"kernel32\" ()&",
        "MessageBox|\"user32\" Alias \"MessageBoxA\" (hwnd&, lpText As String, lpCaption As String, wType&)&" }, Rows(_set, "Functions"));
    }

    [Fact]
    public void LoadRefusesOtherTypes()
    {
      foreach (FileIO.FileType _type in new[] { FileIO.FileType.APIViewerAPV, FileIO.FileType.Unknown })
      {
        // Assert.Throws matches the exact type, so a subclass of Exception would fail the test.
        // Both cases use the .apv extension, so only the type argument differs.
        Exception _error = Assert.Throws<Exception>(() => new FileIO().Load(WriteFile(".apv", "x"), _type));
        Assert.Equal("Unsupported file type", _error.Message);
      }
    }
  }
}
