/*
 * Loads an API declaration file into a DataSet holding one table per kind of declaration, lists
 * the names in the chosen table, and hands each selected row to the plug-in, appending the code it
 * returns to the output box. The five check boxes are copied into Settings on every change and
 * then pushed into the plug-in, which redraws its preview. The last file that loaded is kept in
 * AppSettings and reopened when a window is built.
 */
using System;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace APIViewer
{
  /// <summary>
  /// Lists the declarations of an API file and hands the chosen ones to the synBB4W plug-in.
  /// </summary>
  internal class MainWindow : Form
  {
    private FileIO _fileIO = new FileIO();
    private Settings _settings = new Settings();
    private AppSettings _appSettings = new AppSettings();
    private synBB4W.synBB4W _plugIn = new synBB4W.synBB4W();
    /// <summary>
    /// Null until a file loads. Its Tables are indexed by the combo box position, which matches
    /// because the combo box is filled from the same Tables in order.
    /// </summary>
    private DataSet _APIDataSet;

    internal ComboBox _tables = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Bounds = new Rectangle(100, 10, 200, 24) };
    internal ListBox _names = new ListBox { SelectionMode = SelectionMode.MultiExtended, Bounds = new Rectangle(10, 40, 290, 480) };
    internal Button _add = new Button { Text = "Add", Bounds = new Rectangle(310, 8, 80, 26) };
    internal TextBox _output = new TextBox { Multiline = true, ScrollBars = ScrollBars.Both, WordWrap = false, Bounds = new Rectangle(310, 40, 470, 300) };
    internal TextBox _preview = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = false, Bounds = new Rectangle(480, 350, 300, 170) };
    internal Label _status = new Label { Dock = DockStyle.Bottom };
    internal CheckBox _importFunction, _autoFormat, _smartPrefixes, _useFN_LoadDLL, _unicode;

    #region Constructor(s)
    public MainWindow()
    {
      _plugIn.InitPlugIn();
      Text = "API Viewer - " + _plugIn.Syntax + " " + _plugIn.Version;
      ClientSize = new Size(790, 550);

      Button _open = new Button { Text = "Open...", Bounds = new Rectangle(10, 8, 80, 26) };
      _open.Click += delegate { ChooseFile(); };
      _tables.SelectedIndexChanged += delegate { ListNames(); };
      _add.Click += delegate { AddSelected(); };
      Controls.AddRange(new Control[] { _open, _tables, _add, _names, _output, _preview, _status });

      /* Each option is enabled where the plug-in takes it */
      _importFunction = AddOption("ImportFunction", _settings.ImportFunction, _plugIn.ExplConst, 0);
      _autoFormat = AddOption("AutoFormat", _settings.AutoFormat, _plugIn.AutoFormat, 1);
      _smartPrefixes = AddOption("SmartPrefixes", _settings.SmartPrefixes, _plugIn.SmartPrefix, 2);
      _useFN_LoadDLL = AddOption("UseFN_LoadDLL", _settings.UseFN_LoadDLL, _plugIn.GetProcAddress, 3);
      _unicode = AddOption("UNICODE", _settings.UNICODE, true, 4);
      // This runs only after all five boxes are built, since their Enabled values read the plug-in
      // properties that ApplyOptions then overwrites with the stored settings.
      ApplyOptions();

      string _lastFile = _appSettings.GetValue("APIFile", "");
      if (File.Exists(_lastFile))
        OpenFile(_lastFile);
    }
    #endregion

    private CheckBox AddOption(string text, bool isChecked, bool enabled, int row)
    {
      CheckBox _option = new CheckBox { Text = text, Checked = isChecked, Enabled = enabled, Bounds = new Rectangle(310, 350 + row * 24, 160, 22) };
      // The handler is attached after Checked is set, so the initial value does not call
      // SaveOptions, which reads all five fields while later ones are still null.
      _option.CheckedChanged += delegate { SaveOptions(); };
      Controls.Add(_option);
      return _option;
    }

    private void SaveOptions()
    {
      _settings.ImportFunction = _importFunction.Checked;
      _settings.AutoFormat = _autoFormat.Checked;
      _settings.SmartPrefixes = _smartPrefixes.Checked;
      _settings.UseFN_LoadDLL = _useFN_LoadDLL.Checked;
      _settings.UNICODE = _unicode.Checked;
      ApplyOptions();
    }

    private void ApplyOptions()
    {
      _plugIn.ExplConst = _settings.ImportFunction;
      _plugIn.AutoFormat = _settings.AutoFormat;
      _plugIn.SmartPrefix = _settings.SmartPrefixes;
      // Inverted: checking UseFN_LoadDLL turns the plug-in's GetProcAddress off.
      _plugIn.GetProcAddress = !_settings.UseFN_LoadDLL;
      _plugIn.Charset = _settings.UNICODE ? 1 : 0;
      _preview.Text = _plugIn.Preview();
    }

    private void ChooseFile()
    {
      using (OpenFileDialog _dialog = new OpenFileDialog { Filter = "API files (*.txt;*.xml;*.apv)|*.txt;*.xml;*.apv" })
      {
        if (_dialog.ShowDialog(this) == DialogResult.OK)
          OpenFile(_dialog.FileName);
      }
    }

    internal void OpenFile(string name)
    {
      FileIO.FileType _type;
      // The lower-cased extension picks the reader, so "API.TXT" counts as Visual Basic; any other
      // extension gives Unknown, which Load refuses.
      switch (Path.GetExtension(name).ToLowerInvariant())
      {
        case ".txt":
          _type = FileIO.FileType.VisualBasic;
          break;
        case ".xml":
          _type = FileIO.FileType.Xml;
          break;
        case ".apv":
          _type = FileIO.FileType.APIViewerAPV;
          break;
        default:
          _type = FileIO.FileType.Unknown;
          break;
      }

      _fileIO.APIFile = name;
      try
      {
        _APIDataSet = _fileIO.Load(_fileIO.APIFile, _type);
      }
      catch (Exception _error)
      {
        // The message shows in the status line and what was open stays.
        _status.Text = _error.Message;
        return;
      }
      // The path is stored only after a successful load, so the next window reopens the last file
      // that actually loaded.
      _appSettings.SetValue("APIFile", _fileIO.APIFile);
      _status.Text = _fileIO.APIFile;

      _tables.Items.Clear();
      foreach (DataTable _table in _APIDataSet.Tables)
        _tables.Items.Add(_table.TableName);
      // Clearing reset the selection to none, so setting index 0 raises SelectedIndexChanged and
      // ListNames fills the list from the first table.
      if (_tables.Items.Count > 0)
        _tables.SelectedIndex = 0;
    }

    private void ListNames()
    {
      _names.Items.Clear();
      foreach (DataRow _row in _APIDataSet.Tables[_tables.SelectedIndex].Rows)
        _names.Items.Add(_row["Name"]);
    }

    private void AddSelected()
    {
      DataTable _table = _APIDataSet.Tables[_tables.SelectedIndex];
      // SelectedIndices run in ascending order, so the output follows row order, not click order.
      foreach (int _index in _names.SelectedIndices)
      {
        // The data is folded to LF before every LF is widened, so CRLF text is not doubled:
        // "a\r\nb" and "a\nb" both end as "a\r\nb".
        string _name = Convert.ToString(_table.Rows[_index]["Name"]);
        // The XML reader gives LF line ends; the plug-in splits on CRLF.
        string _data = Convert.ToString(_table.Rows[_index]["data"]).Replace("\r\n", "\n").Replace("\n", "\r\n");
        string _code;
        // A table with any other name adds nothing for its selected rows.
        switch (_table.TableName)
        {
          case "Constants":
            _code = _plugIn.GetConst(ref _name, ref _data);
            break;
          case "Types":
            _code = _plugIn.GetType_Renamed(_name, _data);
            break;
          case "Enumerations":
            _code = _plugIn.GetEnum(_name, _data);
            break;
          case "Subroutines":
            _code = _plugIn.GetSub(ref _name, ref _data);
            break;
          case "Functions":
            _code = _plugIn.GetFunc(ref _name, ref _data);
            break;
          default:
            continue;
        }
        // Each result is appended, so repeated Add clicks build up the output.
        _output.AppendText(_code + "\r\n");
      }
    }
  }
}
