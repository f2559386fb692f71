using System;
using System.Data;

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
    /// Only VisualBasic and Xml are handled; any other type, including Unknown and APIViewerAPV,
    /// throws.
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

      return _APIDataSet;
    }

    private DataSet LoadXml(string name, FileType type)
    {
      DataSet _APIDataSet = new DataSet();

      // ReadXml infers the tables and columns from the file, so each element's text lands in a
      // column named after its table with "_text".
      _APIDataSet.ReadXml(name);

      /* Rename fields so they are TableName.Data, not TableName.TableName_Text */
      for (int i = 0; i < _APIDataSet.Tables.Count; i++)
      {
        try
        {
          // A table without that column throws here and is skipped, keeping its columns as read.
          _APIDataSet.Tables[i].Columns[_APIDataSet.Tables[i].TableName + "_text"].ColumnName = "data";
        }
        catch { }
      }
      // Marks every loaded row unchanged, so the data set starts with no pending edits.
      _APIDataSet.AcceptChanges();

      return _APIDataSet;
    }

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
