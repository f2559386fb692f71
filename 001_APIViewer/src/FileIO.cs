/*
 * Reads an API declaration file into a DataSet whose tables each hold a "Name" and a "data"
 * column, dispatching on the caller's FileType. Visual Basic source is scanned line by line into
 * five fixed tables (constants, types, enumerations, subroutines and functions). XML is loaded
 * with DataSet.ReadXml, and each table's text column is renamed to "data" to match. Both loaders
 * end with AcceptChanges, so the returned rows carry no pending-change state.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;

namespace APIViewer
{
  internal class FileIO
  {
    #region Constructor(s)
    public FileIO()
    {
    }
    #endregion

    public enum FileType
    {
      Unknown,
      VisualBasic,
      APIViewerAPV,
      Xml
    }

    public string APIFile { get; set; }

    /// <summary>
    /// Only VisualBasic and Xml are handled; APIViewerAPV and Unknown fall to the default branch
    /// and throw.
    /// </summary>
    public DataSet Load(string name, FileType type)
    {
      DataSet _APIDataSet = null;

      switch (type)
      {
        case FileType.VisualBasic:
          _APIDataSet = LoadVisualBasic(name, type);
          break;
        case FileType.Xml:
          _APIDataSet = LoadXml(name, type);
          break;
        default:
          throw new Exception("Unsupported file type");
      }

      return _APIDataSet;
    }

    private DataSet LoadVisualBasic(string name, FileType type)
    {
      DataSet _APIDataSet = new DataSet();
      foreach (string _tableName in new string[] { "Constants", "Types", "Enumerations", "Subroutines", "Functions" })
      {
        _APIDataSet.Tables.Add(_tableName).Columns.AddRange(new DataColumn[] { new DataColumn("Name"), new DataColumn("data") });
      }

      /* Blank lines, comments and other statements match none of the kinds and are skipped */
      string[] _lines = File.ReadAllLines(name);
      for (int i = 0; i < _lines.Length; i++)
      {
        // Trimming first lets indented lines match, and stripping Public/Private sends "Public
        // Const X = 1" down the same path as "Const X = 1".
        string _line = _lines[i].Trim();
        if (_line.StartsWith("Public "))
          _line = _line.Substring(7);
        else if (_line.StartsWith("Private "))
          _line = _line.Substring(8);

        if (_line.StartsWith("Const "))
        {
          // The name runs from after "Const " to " = ", and the value is cut at the first
          // apostrophe. For example, "Const MAX_PATH = 260 ' limit" gives name "MAX_PATH" and
          // value "260".
          int _equals = _line.IndexOf(" = ");
          string _value = _line.Substring(_equals + 3).Split('\'')[0];
          _APIDataSet.Tables["Constants"].Rows.Add(_line.Substring(6, _equals - 6), _value.Trim());
        }
        else if (_line.StartsWith("Type ") || _line.StartsWith("Enum "))
        {
          /* The body lines stay as written, joined with CRLF as the plug-in splits them */
          string _end = "End " + _line.Substring(0, 4);
          List<string> _body = new List<string>();
          // This advances the shared index i, so body lines are not scanned again by the outer
          // loop. It stops on the trimmed "End Type"/"End Enum" line or at end of file, and the
          // outer i++ then steps past that end line.
          for (i++; i < _lines.Length && !_lines[i].Trim().StartsWith(_end); i++)
            _body.Add(_lines[i]);
          // The row name is the first word after "Type " or "Enum ".
          _APIDataSet.Tables[_line.StartsWith("Type ") ? "Types" : "Enumerations"].Rows.Add(_line.Substring(5).Split(' ')[0], string.Join("\r\n", _body));
        }
        else if (_line.StartsWith("Declare Sub ") || _line.StartsWith("Declare Function "))
        {
          /* The text after Lib, with ByVal dropped and type characters for the plain numeric types */
          int _lib = _line.IndexOf(" Lib ");
          // For example, "Declare Function GetTickCount Lib "kernel32" () As Long" gives name
          // "GetTickCount" (third word before " Lib ") and data "kernel32" ()&.
          string _data = _line.Substring(_lib + 5).Replace("ByVal ", "").Replace(" As Integer", "%").Replace(" As Long", "&")
            .Replace(" As Single", "!").Replace(" As Double", "#").Replace(" As Currency", "@");
          _APIDataSet.Tables[_line.StartsWith("Declare Sub ") ? "Subroutines" : "Functions"].Rows.Add(_line.Substring(0, _lib).Split(' ')[2], _data);
        }
      }
      _APIDataSet.AcceptChanges();

      return _APIDataSet;
    }

    private DataSet LoadXml(string name, FileType type)
    {
      DataSet _APIDataSet = new DataSet();

      _APIDataSet.ReadXml(name);

      /* Rename fields so they are TableName.Data, not TableName.TableName_Text */
      for (int i = 0; i < _APIDataSet.Tables.Count; i++)
      {
        try
        {
          // A table with no such text column fails the lookup, and the empty catch leaves that
          // table's columns unchanged.
          _APIDataSet.Tables[i].Columns[_APIDataSet.Tables[i].TableName + "_text"].ColumnName = "data";
        }
        catch { }
      }
      _APIDataSet.AcceptChanges();

      return _APIDataSet;
    }

    /// <summary>
    /// Builds a DataSet named "APV" that holds one empty Declarations table.
    /// </summary>
    private DataSet CreateApvDataSet()
    {
      DataSet _tempSet = new DataSet("APV");
      DataTable _declTable = new DataTable("Declarations");
      DataTable _subTable = new DataTable("Subroutines");
      DataTable _funcTable = new DataTable("Functions");
      DataTable _enumTable = new DataTable("Enumerations");
      _tempSet.Tables.Add(_declTable);
      _tempSet.AcceptChanges();

      return _tempSet;
    }
  }
}
