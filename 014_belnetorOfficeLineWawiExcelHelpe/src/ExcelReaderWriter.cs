/*
 * Moves DataSets into and out of Excel workbooks through OLE DB, treating each worksheet as a
 * table. Import lists the sheets from the provider's schema and fills one DataTable per sheet with
 * SELECT *. Export runs one CREATE TABLE per DataTable and then one INSERT per row, with every
 * value rendered as an SQL literal. SupportedExcelDataTypeMapping, keyed by the lowercased CLR
 * type name, decides both the Excel column type and how each value is formatted, both here and in
 * ReadRowDataAsSeparatedText. Sheet and column names pass through GetExcelSheetName and
 * GetValidColumnCaption, which replace characters that would break the bracketed identifiers.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using Renlarex.Core.Tools;

namespace belnetor.OfficeLine.Wawi.ExcelHelper
{
    /// <summary>
    /// A helper class to handle Excel files.
    /// </summary>
    public class ExcelReaderWriter
    {
        #region CONST

        /// <summary>
        /// Lowercased Type.Name values, e.g. typeof(Int32).Name is Int32 and becomes int32. These
        /// are the only CLR types the export accepts, so a Single or Byte column throws "not
        /// supported".
        /// </summary>
        public struct ClassDataTypes
        {
            public const string SHORT = "int16";
            public const string INT = "int32";
            public const string LONG = "int64";
            public const string STRING = "string";
            public const string DATE = "datetime";
            public const string BOOL = "boolean";
            public const string DECIMAL = "decimal";
            public const string DOUBLE = "double";
        }

        /// <summary>
        /// Jet SQL column types for CREATE TABLE. The same strings serve as switch labels when
        /// values are formatted, so changing one changes both.
        /// </summary>
        public struct ExcelDataTypes
        {
            public const string FLOAT = "FLOAT";
            public const string CURRENCY = "CURRENCY";
            public const string DATE = "DATE";
            public const string CHAR = "CHAR(255)";
        }

        /// <summary>
        /// Extended property key on a DataTable; its value overrides TableName as the sheet name.
        /// </summary>
        public const string TABLE_NAME_PROPERTY = "TableName";
        /// <summary>
        /// Column of the OLE DB tables schema rowset that holds each sheet or range name.
        /// </summary>
        public const string TABLE_NAME_PROPERTY2 = "TABLE_NAME";

        #endregion

        #region Methods

        /// <summary>
        /// Returns one DataTable per entry of the tables schema, named ranges included, each named
        /// after its entry with the quotes and a trailing $ removed.
        /// </summary>
        public static DataSet ImportFromExcel(string connectionString, string fileName)
        {
            try
            {
                var xlDataSet = new DataSet();
                OleDbConnectionStringBuilder cnSb = new OleDbConnectionStringBuilder();
                cnSb.ConnectionString = connectionString;
                cnSb.DataSource = fileName;

                string[] sheetNames;
                try
                {
                    // Sheet names are read over a separate, short-lived connection. Any failure
                    // there reaches the caller as an ApplicationException carrying the original
                    // message.
                    sheetNames = GetExcelSheetNames(cnSb.ConnectionString);
                }
                catch (Exception ex)
                {
                    throw new ApplicationException(string.Format("Tabellen lesen fehlgeschlagen. {0}", ex.Message));
                }

                DbProviderFactory factory = DbProviderFactories.GetFactory("System.Data.OleDb");
                DbDataAdapter dataAdapter = factory.CreateDataAdapter();

                // The connection is not opened here: DbDataAdapter.Fill opens a closed connection
                // itself and closes it again after each sheet.
                using (DbConnection cn = factory.CreateConnection())
                {
                    cn.ConnectionString = cnSb.ConnectionString;
                    foreach (string sheetName in sheetNames)
                    {
                        DbCommand cmd = factory.CreateCommand();
                        // The raw schema name goes inside the brackets, with its quotes and $,
                        // e.g. [Daten$] or ['Mein Blatt$'], because that is the form the provider
                        // reported.
                        cmd.CommandText = string.Format("SELECT * FROM [{0}]", sheetName);
                        cmd.Connection = cn;

                        dataAdapter.SelectCommand = cmd; // Set the command object as the SELECT command for the adapter.

                        // Schema names usually end in "$", e.g. "Daten$" gives the table "Daten".
                        // Surrounding quotes are removed, and names that don't end in "$" are
                        // kept as they are.
                        string tableName = sheetName.Trim('\'');
                        var temp = new DataTable(tableName.EndsWith("$") ? tableName.Substring(0, tableName.Length - 1) : tableName);
                        dataAdapter.Fill(temp);
                        Debug.WriteLine(string.Format("Import from Table '{0}' ...", temp.TableName));
                        // Two entries that reduce to the same name, such as the sheet Daten$ and
                        // the range Daten, make Tables.Add throw a DuplicateNameException.
                        xlDataSet.Tables.Add(temp);

                    }
                }
                return xlDataSet;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The file is deleted before anything else, so it is gone even when the DataSet is empty
        /// or the export fails later.
        /// </summary>
        public static void ExportToExcel(DataSet dataSet, string connectionString, string fileName, bool deleteExistingFile)
        {
            if (deleteExistingFile && File.Exists(fileName))
            {
                File.Delete(fileName);
            }
            ExportToExcel(dataSet, connectionString, fileName);
        }

        public static void ExportToExcel(DataSet dataSet, string connectionString, string fileName)
        {
            try
            {
                // A null or table-less DataSet does nothing: no connection is opened and no file
                // is created.
                if (dataSet != null && dataSet.Tables.Count > 0)
                {
                    OleDbConnectionStringBuilder cnSb = new OleDbConnectionStringBuilder();
                    cnSb.ConnectionString = connectionString;
                    // fileName replaces any Data Source already present in connectionString.
                    cnSb.DataSource = fileName;

                    using (OleDbConnection cn = new OleDbConnection(cnSb.ConnectionString))
                    {
                        OleDbCommand cmd = null;
                        try
                        {
                            cn.Open();
                        }
                        catch (Exception ex)
                        {
                            throw new ApplicationException(string.Format("OleDbConnection öffnen fehlgeschlagen. {0}", ex.Message));
                        }

                        // Each table becomes its own sheet, and its CREATE TABLE must succeed
                        // before any of its rows are inserted. The first failing table or row
                        // stops the whole export with an ApplicationException. Statements run one
                        // at a time without a transaction.
                        foreach (DataTable dataTable in dataSet.Tables)
                        {
                            try
                            {
                                // create excel sheet --> create excel table
                                cmd = new OleDbCommand(GetCreateTableCommand(dataTable), cn);
                                cmd.ExecuteNonQuery();
                                cmd.Dispose();
                                Debug.WriteLine(string.Format("Tabelle '{0}' eingefügt.", GetExcelSheetName(dataTable, true, '_')));
                            }
                            catch (Exception ex)
                            {
                                throw new ApplicationException(string.Format("Tabelle '{0}' erzeugen fehlgeschlagen. {1}", dataTable.TableName, ex.Message));
                            }


                            // create new rows
                            for (int rowIndex = 0; rowIndex < dataTable.Rows.Count; rowIndex++)
                            {
                                // There is one INSERT per row, and the reported row number is
                                // 1-based: a failure at rowIndex 0 reports Zeile 1.
                                cmd = new OleDbCommand(GetInsertCommand(dataTable, rowIndex), cn);
                                try
                                {
                                    cmd.ExecuteNonQuery();
                                    cmd.Dispose();
                                }
                                catch (Exception ex)
                                {
                                    throw new ApplicationException(string.Format("Zeile {0}: Daten einfügen fehlgeschlagen. {1}", (rowIndex + 1), ex.Message));
                                }
                            }
                            Debug.WriteLine("{0} Datensätze in Tabelle '{1}' eingefügt.", dataTable.Rows.Count, GetExcelSheetName(dataTable, true, '_'));
                        }
                        cn.Close();
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the names of all worksheets in the Excel datasource.
        /// </summary>
        /// <param name="connectionString">Connection String for the OLEDB</param>
        /// <returns>Array with the worksheet names, or null if no schema information is available.</returns>
        public static string[] GetExcelSheetNames(string connectionString)
        {
            //recordset Auflistungsoptionen: http://msdn.microsoft.com/en-us/library/windows/desktop/ms723539(v=vs.85).aspx
            DataTable dt = null;
            string[] excelSheets = null;
            using (OleDbConnection con = new OleDbConnection(connectionString))
            {
                try
                {
                    con.Open();
                }
                catch (Exception ex)
                {
                    throw new ApplicationException(string.Format("OleDbConnection öffnen fehlgeschlagen. {0}", ex.Message));
                }

                // A null restriction returns every table-like entry, so the result holds both
                // worksheets, which the provider names with a trailing $, and named ranges.
                dt = con.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null);

                if (dt == null)
                {
                    return null;
                }

                excelSheets = new string[dt.Rows.Count];
                var i = 0;
                foreach (DataRow row in dt.Rows)
                {
                    // Names are copied in the order the provider returns them; quoted names such
                    // as 'Mein Blatt$' keep their quotes.
                    excelSheets[i++] = row[TABLE_NAME_PROPERTY2].ToString();
                }
                con.Close();
            }
            return excelSheets;
        }

        private static string GetCreateTableCommand(DataTable dataTable)
        {
            try
            {
                Dictionary<string, string> dataTypeMapping = SupportedExcelDataTypeMapping();
                var cmd = new StringBuilder();
                // For an Int32 column Id and a String column Name this builds CREATE TABLE
                // [Artikel] ([Id] FLOAT,[Name] CHAR(255)).
                cmd.AppendFormat("CREATE TABLE [{0}] (", GetExcelSheetName(dataTable, true, '_'));
                foreach (DataColumn column in dataTable.Columns)
                {
                    string colName = string.Empty;
                    string colType = ExcelDataTypes.CHAR;
                    // A type outside the mapping aborts the whole statement instead of falling
                    // back to CHAR(255).
                    if (dataTypeMapping.ContainsKey(column.DataType.Name.ToLower()))
                    {
                        colType = dataTypeMapping[column.DataType.Name.ToLower()];
                    }
                    else
                    {
                        throw new ApplicationException(string.Format("Datentyp '{0}' nicht unterstützt.", column.DataType.Name));
                    }

                    // The caption is used rather than ColumnName; it defaults to ColumnName when
                    // unset. Spaces are kept because the name is bracketed.
                    colName = GetValidColumnCaption(column.Caption, true, '_');
                    cmd.AppendFormat("[{0}] {1},", colName, colType);
                }
                // The trailing comma becomes the closing parenthesis. Commas in names were already
                // replaced, so the last comma is the trailer. A table with no columns has no
                // comma, LastIndexOf returns -1, and Replace throws, so at least one column is
                // required.
                cmd = cmd.Replace(',', ')', cmd.ToString().LastIndexOf(','), 1);
                return cmd.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds the INSERT for one row, e.g. INSERT INTO [Artikel]([Id],[Preis],[Datum]) VALUES (
        /// 42, 12.5, NULL) for Id 42, Preis 12.5m and a DBNull date. It uses the same caption and
        /// type rules as GetCreateTableCommand, so names and types match the created sheet.
        /// </summary>
        private static string GetInsertCommand(DataTable dataTable, int rowIndex)
        {
            try
            {
                var cmd = new StringBuilder();
                Dictionary<string, string> dataTypeMapping = SupportedExcelDataTypeMapping();
                cmd.AppendFormat("INSERT INTO [{0}](", GetExcelSheetName(dataTable, true, '_'));

                // Add names of columns to insert new values into.
                foreach (DataColumn column in dataTable.Columns)
                {
                    string colName = string.Empty;
                    colName = GetValidColumnCaption(column.Caption, true, '_');
                    cmd.AppendFormat("[{0}],", colName);
                }
                // Each name is followed by its own comma, so the last comma is always the one
                // after the final column.
                cmd = cmd.Replace(',', ')', cmd.ToString().LastIndexOf(','), 1);

                // Append new values to the columns
                cmd.Append(" VALUES (");
                foreach (DataColumn column in dataTable.Columns)
                {
                    string colType = ExcelDataTypes.CHAR;
                    if (dataTypeMapping.ContainsKey(column.DataType.Name.ToLower()))
                    {
                        colType = dataTypeMapping[column.DataType.Name.ToLower()];
                    }
                    else
                    {
                        throw new ApplicationException(string.Format("Datentyp '{0}' nicht unterstützt.", column.DataType.Name));
                    }

                    // Numbers are parsed from their current-culture text and written in invariant
                    // culture: under a German culture 12.5m becomes 12,5 and then goes out as
                    // 12.5. DBNull gives an empty string, which fails to parse and becomes NULL.
                    switch (colType)
                    {
                        case ExcelDataTypes.FLOAT:
                            {
                                double value;
                                if (TryParseDouble(dataTable.Rows[rowIndex][column], out value))
                                {
                                    // Boolean columns map to FLOAT and are written as 1 or 0.
                                    cmd.AppendFormat(" {0},", value.ToString(CultureInfo.InvariantCulture));
                                }
                                else
                                {
                                    cmd.Append(" NULL,");
                                }
                            }
                            break;

                        case ExcelDataTypes.CURRENCY:
                            {
                                decimal value;
                                if (decimal.TryParse(dataTable.Rows[rowIndex][column].ToString(), out value))
                                {
                                    cmd.AppendFormat(" {0},", value.ToString(CultureInfo.InvariantCulture));
                                }
                                else
                                {
                                    cmd.Append(" NULL,");
                                }
                            }
                            break;
                        case ExcelDataTypes.DATE:
                            {
                                DateTime value;
                                // Dates also pass through current-culture text. A date that
                                // DateTimeHelper.IsValidDateTime rejects becomes NULL; an accepted
                                // one is written as a quoted invariant string in month/day/year
                                // order with the time.
                                if (DateTime.TryParse(dataTable.Rows[rowIndex][column].ToString(), out value))
                                {
                                    if (DateTimeHelper.IsValidDateTime(value))
                                    {
                                        cmd.AppendFormat(" '{0}',", value.ToString(CultureInfo.InvariantCulture));
                                    }
                                    else
                                    {
                                        cmd.Append(" NULL,");
                                    }
                                }
                                else
                                {
                                    cmd.Append(" NULL,");
                                }
                            }
                            break;
                        case ExcelDataTypes.CHAR:
                            // Text is not quoted here; quoting and escaping come from the
                            // ToSqlString extension.
                            cmd.AppendFormat(" {0},", dataTable.Rows[rowIndex][column].ToString().ToSqlString());
                            break;
                        default:
                            try
                            {
                                cmd.AppendFormat(" '{0}',", dataTable.Rows[rowIndex][column].ToString());
                            }
                            catch
                            {
                            }
                            break;
                    }
                }
                // Each value ends with its own comma, so the last comma is the trailer even when a
                // text value contains commas.
                cmd = cmd.Replace(',', ')', cmd.ToString().LastIndexOf(','), 1);
                return cmd.ToString();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Bool values are converted directly, since their text True or False would not parse as a
        /// number. Other values are parsed from ToString in the current culture, and DBNull, whose
        /// text is empty, gives false.
        /// </summary>
        private static bool TryParseDouble(object data, out double value)
        {
            if (data is bool)
            {
                value = (bool)data ? 1 : 0;
                return true;
            }
            return double.TryParse(data.ToString(), out value);
        }

        /// <summary>
        /// Renders one row as a delimited line using the export's type mapping. With
        /// columnSeparator ';' and textSeparator '"', the row (42, "A;B", DBNull date) becomes
        /// 42;"AB"; and unparsable numbers or dates become empty fields. Columns 0 through
        /// maxColumnCount are read, so 2 yields three fields and a negative value yields an empty
        /// string. dataRow is indexed by position, so it must have the column layout of dataTable.
        /// </summary>
        public static string ReadRowDataAsSeparatedText(DataTable dataTable, DataRow dataRow, int maxColumnCount,
            char columnSeparator, char textSeparator)
        {
            string result = string.Empty;

            try
            {
                Dictionary<string, string> dataTypeMapping = SupportedExcelDataTypeMapping();

                // Lese Werte aus den Spalten der DataRow in den Ergebnisstring
                for (int col = 0; col < dataTable.Columns.Count; col++)
                {
                    // Leere Spalten am Ende ignorieren
                    if (col > maxColumnCount) break;

                    DataColumn column = dataTable.Columns[col];
                    string newVal = string.Empty;
                    string colType = ExcelDataTypes.CHAR;

                    // Unsupported column types throw here just as in the export.
                    if (dataTypeMapping.ContainsKey(column.DataType.Name.ToLower()))
                    {
                        colType = dataTypeMapping[column.DataType.Name.ToLower()];
                    }
                    else
                    {
                        throw new ApplicationException(string.Format("Datentyp '{0}' nicht unterstützt.", column.DataType.Name));
                    }

                    switch (colType)
                    {
                        case ExcelDataTypes.FLOAT:
                            {
                                double value;
                                // Unparsable or null numbers become an empty field rather than
                                // NULL. Booleans become 1 or 0.
                                if (TryParseDouble(dataRow[col], out value))
                                {
                                    newVal = value.ToString(CultureInfo.InvariantCulture);
                                }
                            }
                            break;

                        case ExcelDataTypes.CURRENCY:
                            {
                                decimal value;
                                if (decimal.TryParse(dataRow[col].ToString(), out value))
                                {
                                    newVal = value.ToString(CultureInfo.InvariantCulture);
                                }
                            }
                            break;
                        case ExcelDataTypes.DATE:
                            {
                                DateTime value;
                                if (DateTime.TryParse(dataRow[col].ToString(), out value))
                                {
                                    if (DateTimeHelper.IsValidDateTime(value))
                                    {
                                        newVal = value.ToString(CultureInfo.InvariantCulture);
                                    }
                                }
                            }
                            break;
                        case ExcelDataTypes.CHAR:
                            {
                                try
                                {
                                    newVal = dataRow[col].ToString();
                                    if (!string.IsNullOrWhiteSpace(newVal))
                                    {
                                        if (newVal.Contains(textSeparator.ToString(CultureInfo.InvariantCulture)))
                                        {
                                        }
                                    }
                                    // Text is wrapped in textSeparator even when empty, so a
                                    // DBNull text value gives two adjacent separators.
                                    newVal = string.Concat(textSeparator, newVal, textSeparator);
                                }
                                catch (Exception)
                                {
                                    throw;
                                }

                            }
                            break;
                        default:
                            {
                                try
                                {
                                    newVal = dataRow[col].ToString();
                                }
                                catch (Exception)
                                {
                                    throw;
                                }
                                
                            }
                            break;
                    }

                    // Falls der Wert die Separatorzeichen enthält, diese aus dem Wert entfernen
                    if (!string.IsNullOrWhiteSpace(newVal))
                    {
                        // Column separators are removed from every non-blank value, quoted text
                        // included, so no field can split the line.
                        if (newVal.Contains(columnSeparator.ToString(CultureInfo.InvariantCulture)))
                        {
                            newVal = newVal.Replace(columnSeparator.ToString(CultureInfo.InvariantCulture), "");
                        }
                    }

                    // Spaltentrennzeichen hinzufügen
                    if (col > 0)
                    {
                        // A separator goes before every field but the first, so an empty last
                        // field leaves the line ending in a separator.
                        result += columnSeparator;
                    }

                    // Newval als neuen Text an result anfügen
                    result += newVal;
                }
                return result;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Gibt den gültigen Table-Name
        /// (siehe https://support.office.com/en-ca/article/Rename-workbooks-worksheets-and-cells-c3121502-79f1-4185-823d-fddc0b68c75f)
        /// zurück.
        /// Falls die ExtendedProperty TableName im DatenTable gesetzt ist, wird diese zurückgegeben, ansonsten der DataTable-Name.
        /// </summary>
        /// <param name="dataTable">DataTable</param>
        /// <param name="replaceInvalidChars">Ungültige Zeichen im Name ersetzen?</param>
        /// <param name="replaceChar">Char der gewünschten Zeichen im Namen ersetzen</param>
        /// <returns>Gültiger Tabellenblattname</returns>
        public static string GetExcelSheetName(DataTable dataTable, bool replaceInvalidChars, char replaceChar)
        {
            // The extended property wins over TableName. A table named Sheet1 whose property is
            // Artikel Liste-2 yields Artikel_Liste_2 when replaceChar is '_'.
            string tableName = dataTable.TableName;
            if (dataTable.ExtendedProperties.ContainsKey(TABLE_NAME_PROPERTY))
            {
                tableName = dataTable.ExtendedProperties[TABLE_NAME_PROPERTY].ToString();
            }
            if (replaceInvalidChars)
            {
                tableName = tableName.Replace(' ', replaceChar);
                tableName = tableName.Replace('-', replaceChar);
                tableName = tableName.Replace('#', replaceChar);
                tableName = tableName.Replace(',', replaceChar);
                tableName = tableName.Replace('[', replaceChar);
                tableName = tableName.Replace(']', replaceChar);
                tableName = tableName.Replace('\'', replaceChar);
            }
            return tableName;
        }

        /// <summary>
        /// A new dictionary is built on each call. Keys are lowercase, so callers lowercase
        /// Type.Name before looking it up.
        /// </summary>
        public static Dictionary<string, string> SupportedExcelDataTypeMapping()
        {
            var map = new Dictionary<string, string>();
            map.Add(ClassDataTypes.SHORT, ExcelDataTypes.FLOAT);
            map.Add(ClassDataTypes.INT, ExcelDataTypes.FLOAT);
            map.Add(ClassDataTypes.LONG, ExcelDataTypes.FLOAT);
            map.Add(ClassDataTypes.STRING, ExcelDataTypes.CHAR);
            map.Add(ClassDataTypes.DATE, ExcelDataTypes.DATE);
            // Booleans map to FLOAT and are written as 1 or 0.
            map.Add(ClassDataTypes.BOOL, ExcelDataTypes.FLOAT);
            map.Add(ClassDataTypes.DECIMAL, ExcelDataTypes.CURRENCY);
            map.Add(ClassDataTypes.DOUBLE, ExcelDataTypes.FLOAT);
            return map;
        }

        /// <summary>
        /// Gibt den gültigen Spalten-Namen für OLEDBConnection zurück 
        /// </summary>
        /// <param name="caption">Spaltenheader</param>
        /// <param name="replaceInvalidChars">Ungültige Zeichen im Name ersetzen?</param>
        /// <param name="replaceChar">Char der gewünschten Zeichen im Namen ersetzen</param>
        /// <returns></returns>
        public static string GetValidColumnCaption(string caption, bool replaceInvalidChars, char replaceChar)
        {
            // Unlike GetExcelSheetName, this keeps spaces, since column names are always
            // bracketed: Preis [EUR] becomes Preis _EUR_. A null caption comes back as null only
            // when replaceInvalidChars is false.
            string colCaption = caption;
            if (replaceInvalidChars)
            {
                colCaption = colCaption.Replace('-', replaceChar);
                colCaption = colCaption.Replace('#', replaceChar);
                colCaption = colCaption.Replace(',', replaceChar);
                colCaption = colCaption.Replace('[', replaceChar);
                colCaption = colCaption.Replace(']', replaceChar);
                colCaption = colCaption.Replace('\'', replaceChar);
            }
            return colCaption;
        }

        #endregion
    }
}
