/*
 * Reads and writes the ELBELORDmsDocumentLink table, which links DMS documents to records of a
 * client. LinkExists checks for a row by client, source and first integer key. Insert writes one
 * DocumentLinkItem through an insert statement that is built from that class's properties.
 */
using Renlarex.OfficeLine.DMS;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using System.Linq;

namespace belnetor.Sage100.Integration.Dms;

public static class DocumentLinkData
{
    /// <summary>
    /// Built once, when the class is first used, and reused by every Insert call.
    /// </summary>
    readonly static string _insertStatement = SqlBuilder.GetSqlInsertString(new DocumentLinkItem(), "ELBELORDmsDocumentLink", null,null,false);
    public static bool LinkExists(Mandant man, int source,int intKey1)
    {
        // Rows with IsPrintedDocument equal to 2 are ignored, so a record linked only by such rows
        // counts as unlinked.
        string statement = "select intKey1 from ELBELORDmsDocumentLink where Mandant = @manId and source = @source and intKey1 = @intKey1 and IsPrintedDocument != 2";
        // The check is true whenever a matching row exists.
        return man.MainDevice.ExecuteScalar<string>(statement, new { manId = man.Id, source, intKey1 }) != null;
    }

    public static void Insert(Mandant man, DocumentLinkItem item)
    {
        man.MainDevice.Execute(_insertStatement, item);
    }

}

/// <summary>
/// One row of the link table; Insert binds these properties as the statement's parameters.
/// </summary>
public class DocumentLinkItem
{
    public int Source { get; set; } 
    public short Mandant { get; set; } 
    public int IntKey1 { get; set; } 
    public int IntKey2 { get; set; } 
    public int IntKey3 { get; set; } 
    public string VarCharKey1 { get; set; } 
    public string VarCharKey2 { get; set; } 
    public string VarCharKey3 { get; set; } 
    public string DMSDocumentId { get; set; } 
    public int IsPrintedDocument { get; set; } 
    public string DmsID { get; set; } 

} 
