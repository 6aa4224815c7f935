/*
 * Builds OLE DB connection strings for Excel workbooks and exports the result of a query run on a
 * Mandant's main device into one worksheet. CreateXlConnString1 fills a fixed template and returns
 * text. CreateXlConnString2 assembles an OleDbConnectionStringBuilder and leaves the data source
 * unset when no file name is given, so ExcelReaderWriter can set it later.
 * ExportOfficeLineQryToExcel reads the query into a single DataTable whose column types come from
 * the first row, tags it with the sheet name via setTableName, and passes the DataSet to
 * ExcelReaderWriter.ExportToExcel. Apart from the two null-argument checks, failures come back as
 * a 25020 entry in the ApplicationStateInfo and a false return.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;

using System.Diagnostics;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.OfficeLine.Wawi.ExcelHelper
{
    public class ExcelHelper
    {
        /// <summary>
        /// Template for pre-2007 .xls files. CreateXlConnString1 fills the {0} in Data Source with
        /// string.Format. The extended properties are wrapped in double quotes because their value
        /// itself contains a semicolon.
        /// </summary>
        private const string XL_CONN_JET = "Provider=" + XL_CONN_JET_PROVIDER + ";Data Source={0};Mode=" + XL_CONN_MODE_SHARE_EXCLUSIVE + ";Extended Properties=\"" + XL_CONN_JET_EXTENDED_PROPS + "\"";
        private const string XL_CONN_ACE = "Provider=" + XL_CONN_ACE_XL_XML_PROVIDER + ";Data Source={0};Mode=" + XL_CONN_MODE_SHARE_EXCLUSIVE + ";Extended Properties=\"" + XL_CONN_ACE_XL_XML_EXTENDED_PROPS + "\"";

        /// <summary>
        /// Provider and extended-properties pairs; in each, HDR=YES makes the provider treat the
        /// first sheet row as column names.
        /// </summary>
        private const string XL_CONN_JET_PROVIDER = "Microsoft.Jet.OLEDB.4.0";
        private const string XL_CONN_JET_EXTENDED_PROPS = "Excel 8.0;HDR=YES";
        private const string XL_CONN_ACE_XML_PROVIDER = "Microsoft.ACE.OLEDB.12.0 XML";
        private const string XL_CONN_ACE_XML_EXTENDED_PROPS = "Excel 12.0 XML;HDR=YES";
        private const string XL_CONN_ACE_XL_BIN_PROVIDER = "Microsoft.ACE.OLEDB.12.0";
        private const string XL_CONN_ACE_XL_BIN_EXTENDED_PROPS = "Excel 12.0;HDR=YES";
        private const string XL_CONN_ACE_XL_XML_PROVIDER = "Microsoft.ACE.OLEDB.12.0";
        private const string XL_CONN_ACE_XL_XML_EXTENDED_PROPS = "Excel 12.0 XML;HDR=YES";

        /// <summary>
        /// Values for the OLE DB Mode keyword. The string templates use Share Exclusive, while
        /// CreateXlConnString2 uses Share Deny None.
        /// </summary>
        private const string XL_CONN_MODE_SHARE_DENY_NONE = "Share Deny None";
        private const string XL_CONN_MODE_SHARE_EXCLUSIVE = "Share Exclusive";
        private const string XL_CONN_MODE_SHARE_DENY_WRITE = "Share Deny Write";

        /// <summary>
        /// Erstellt den Connection-String für das Excel-Object Model abhängig von Excel Format 2007 oder älter
        /// </summary>
        /// <param name="isXl2007">Ist Excel neuer als 12 (Office 2007)</param>
        /// <param name="filename">Dateipfad oder leer</param>
        /// <returns></returns>
        public static string CreateXlConnString1(bool isXl2007, string filename)
        {
            string connstr = string.Empty;

            // Connection String
            if (isXl2007)
            {
                //http://www.connectionstrings.com/excel-2007
                connstr = XL_CONN_ACE;
            }
            else
            {
                //http://www.connectionstrings.com/excel-2003-xls-ole-db-2/
                connstr = XL_CONN_JET;
            }

            // With a null or empty file name the template is returned with the literal {0} still
            // in the Data Source value; Daten.xlsx gives Data Source=Daten.xlsx.
            if (!string.IsNullOrEmpty(filename))
            {
                connstr = string.Format(connstr, filename);
            }

            // Return the connection string.
            using (OleDbConnection cn = new OleDbConnection(connstr))
            {
                // Constructing the connection makes OLE DB parse the string, so a malformed string
                // throws an ArgumentException here; the connection is never opened and is disposed
                // on return.
                return cn.ConnectionString;
            }
        }

        /// <summary>
        /// Erstellt den Connection-String für das Excel-Object Model abhängig von Excel Format 2007 oder älter
        /// </summary>
        /// <param name="isXl2007">Ist Excel neuer als 12 (Office 2007)</param>
        /// <param name="filename">Dateipfad oder leer</param>
        /// <returns></returns>
        public static OleDbConnectionStringBuilder CreateXlConnString2(bool isXl2007, string filename)
        {
            string mode = string.Empty;

            // Share Deny None does not lock other processes out of the workbook, unlike the Share
            // Exclusive in the templates.
            mode = XL_CONN_MODE_SHARE_DENY_NONE;

            // Connection String
            OleDbConnectionStringBuilder cnSb = new OleDbConnectionStringBuilder();

            if (!isXl2007)
            {
                // The builder quotes values that contain semicolons, such as Excel 8.0;HDR=YES, so
                // no manual quotes are needed, unlike in the string templates.
                cnSb.Provider = XL_CONN_JET_PROVIDER;
                if (!string.IsNullOrWhiteSpace(mode))
                    cnSb.Add("Mode", mode);
                cnSb.Add("Extended Properties", XL_CONN_JET_EXTENDED_PROPS);
            }
            else
            {
                // xlOption picks the provider and property pair for 2007 files; with 3 the result
                // has the same provider and properties as XL_CONN_ACE, but a different Mode.
                int xlOption = 3;
                switch (xlOption)
                {
                    case 1:
                        cnSb.Provider = XL_CONN_ACE_XML_PROVIDER;
                        if (!string.IsNullOrWhiteSpace(mode))
                            cnSb.Add("Mode", mode);
                        cnSb.Add("Extended Properties", XL_CONN_ACE_XML_EXTENDED_PROPS);
                        break;
                    case 2:
                        cnSb.Provider = XL_CONN_ACE_XL_BIN_PROVIDER;
                        if (!string.IsNullOrWhiteSpace(mode))
                            cnSb.Add("Mode", mode);
                        cnSb.Add("Extended Properties", XL_CONN_ACE_XL_BIN_EXTENDED_PROPS);
                        break;
                    case 3:
                        cnSb.Provider = XL_CONN_ACE_XL_XML_PROVIDER;
                        if (!string.IsNullOrWhiteSpace(mode))
                            cnSb.Add("Mode", mode);
                        cnSb.Add("Extended Properties", XL_CONN_ACE_XL_XML_EXTENDED_PROPS);
                        break;
                    default:
                        break;
                }
            }

            // Without a file name the builder has no DataSource; ExcelReaderWriter.ImportFromExcel
            // and ExportToExcel set it from their own fileName argument.
            if (string.IsNullOrEmpty(filename)) return cnSb;

            // Return the connection string.
            cnSb.DataSource = filename;
            return cnSb;
        }

        /// <summary>
        /// Exportiert das Ergebnis einer OfficeLine-SQL-Query in ein Tabellenblatt.
        /// </summary>
        /// <param name="man">Man</param>
        /// <param name="exportQuery">Query</param>
        /// <param name="xlConnectionString">ConnectionString</param>
        /// <param name="xlFileName">Xl-Dateiname</param>
        /// <param name="xlSheetName">Tabellenblattname</param>
        /// <param name="deleteExistingFile">Vorhandene Datei löschen?</param>
        /// <param name="errors">ApplicationStateInfo</param>
        /// <returns>TRUE wenn Export erfolgreich, FALSE wenn Export fehlgeschlagen</returns>
        public static bool ExportOfficeLineQryToExcel(Mandant man, string exportQuery, string xlConnectionString, string xlFileName, string xlSheetName, bool deleteExistingFile, ApplicationStateInfo errors)
        {
            // These checks run outside the try block, so a null here throws instead of giving a
            // false return.
            if (man == null)
                throw new ArgumentNullException("man");
            if (errors == null)
                throw new ArgumentNullException("errors");
            try
            {
                // Create new DataSet for excel data
                DataSet excelDataSet = new DataSet();
                // The constructor gets the raw name, and setTableName then replaces it with the
                // underscore form. A null sheet name makes this setup throw, which the outer catch
                // turns into a 25020 entry and false.
                DataTable excelDataTable = new DataTable(xlSheetName);
                setTableName(excelDataTable, xlSheetName);

                // The reader is disposed before the Excel export starts.
                using (IGenericReader reader = ((GenericDevice)man.MainDevice).GenericConnection.ExecuteReader(exportQuery))
                {
                    // With an empty result no columns are created and the table is never added, so
                    // the DataSet stays empty. ExportToExcel then writes nothing (a requested
                    // deletion of the old file still happens), and the method returns true.
                    if (reader.Read())
                    {
                        for (int i = 0; i < reader.FieldCount; i++)
                        {
                            Type t;
                            // Column types come from the first row only: a NULL there makes the
                            // column String, otherwise the value's runtime type is used, e.g. a
                            // decimal price gives a Decimal column that later maps to CURRENCY.
                            // Values in later rows must convert to that type, or the assignment
                            // throws.
                            if (reader.GetValue(i) == System.DBNull.Value)
                            {
                                t = Type.GetType("System.String");
                            }
                            else
                            {
                                t = reader.GetValue(i).GetType();
                            }
                            // A duplicate column name in the query makes Columns.Add throw a
                            // DuplicateNameException, which ends the export with false.
                            excelDataTable.Columns.Add(reader.GetName(i), t);
                        }
                        excelDataSet.Tables.Add(excelDataTable);
                        DataRow excelDataRow;
                        // A do/while is used because the first Read already positioned the reader
                        // on row one; a plain while loop would skip that row.
                        do
                        {
                            excelDataRow = excelDataTable.NewRow();
                            try
                            {
                                string colname;
                                for (int i = (0); (i
                                            <= (reader.FieldCount - 1)); i = (i + 1))
                                {
                                    colname = reader.GetName(i);
                                    if (excelDataTable.Columns.Contains(colname))
                                        excelDataRow[colname] = reader.GetValue(colname);
                                }
                                excelDataTable.Rows.Add(excelDataRow);
                                excelDataRow.AcceptChanges();

                            }
                            catch (Exception ex)
                            {
                                // A row error is logged and rethrown, so one bad row aborts the
                                // whole export through the outer catch instead of being skipped.
                                Debug.WriteLine(string.Format("{0}", ex.Message));
                                throw;
                            }

                        } while (reader.Read());
                        Debug.WriteLine(string.Format("{0} Datensätze in DataSet der Tabelle '{1}' eingefügt.", excelDataTable.Rows.Count, excelDataTable.TableName));
                    }
                    excelDataSet.AcceptChanges();
                }
                try
                {
                    ExcelReaderWriter.ExportToExcel(excelDataSet, xlConnectionString, xlFileName, deleteExistingFile);
                }
                catch (Exception ex)
                {
                    Debug.WriteLine(string.Format("Export fehlgeschlagen! {0}", ex.Message));
                    errors.AppendError(25020, ex.Message);
                    // The error is recorded here and the method returns false, so a failed export
                    // produces one 25020 entry.
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                // Errors from reading the query or filling the table land here with the same 25020
                // code as export failures.
                Debug.WriteLine(string.Format("ExportOfficeLineQryToExcel fehlgeschlagen! {0}", ex.Message));
                errors.AppendError(25020, ex.Message);
                return false;
            }
        }

        // ReSharper disable once SuggestBaseTypeForParameter
        private static void setTableName(DataTable dataTable, string tableName)
        {
            // Only spaces are replaced here; GetExcelSheetName replaces the other rejected
            // characters when the SQL is built.
            tableName = tableName.Replace(' ', '_');
            dataTable.TableName = tableName;
            // The Add method of ExtendedProperties throws on an existing key, hence the check
            // before writing the value.
            if (dataTable.ExtendedProperties.ContainsKey(ExcelReaderWriter.TABLE_NAME_PROPERTY))
            {
                dataTable.ExtendedProperties[ExcelReaderWriter.TABLE_NAME_PROPERTY] = tableName;
            }
            else
            {
                dataTable.ExtendedProperties.Add(ExcelReaderWriter.TABLE_NAME_PROPERTY, tableName);
            }
        }
    }
}
