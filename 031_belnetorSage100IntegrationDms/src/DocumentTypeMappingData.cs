/*
 * Finds the DMS document type that an ERP document type maps to for one archive configuration.
 * Both lookups read USysDMSDocumentTypeMapping and return the first matching row, or null when no
 * row matches. The overload that takes a print process number tries an extended key first and then
 * a plain key.
 */
using Renlarex.OfficeLine.DMS;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using System.Linq;

namespace belnetor.Sage100.Integration.Dms;


public static class DocumentTypeMappingData
{
    public static DocumentTypeMappingItem GetTypeMapping(Mandant man, int archiveConfigurationID, string kennzeichen, int druckprocessTan)
    {
        // For example, kennzeichen "AB" and druckprocessTan 5 give the key
        // "EXTENDEDPRINTING.AB.5".
        var keyword = $"EXTENDEDPRINTING.{kennzeichen}.{druckprocessTan}";
        var statement = "select * from USysDMSDocumentTypeMapping where ArchiveConfigurationID = @archiveConfigurationID and ErpDocumentType=@erpDocType";
        DocumentTypeMappingItem item = man.MainDevice.QueryFirstOrDefault<DocumentTypeMappingItem>(statement, new { archiveConfigurationID, erpDocType = keyword });
        // A mapping under the extended key takes precedence over the plain one.
        if (item != null)
            return item;

       // The fallback key joins the two values without a separator, so the example gives "AB5"; if
       // that also finds no row, the result is null.
       keyword = $"{kennzeichen}{druckprocessTan}";
        return man.MainDevice.QueryFirstOrDefault<DocumentTypeMappingItem>(statement, new { archiveConfigurationID, erpDocType = keyword });

    }
    /// <summary>
    /// Uses kennzeichen unchanged as the ERP document type.
    /// </summary>
    public static DocumentTypeMappingItem GetTypeMapping(Mandant man,int archiveConfigurationID, string kennzeichen)
    {
        var statement = "select * from USysDMSDocumentTypeMapping where ArchiveConfigurationID = @archiveConfigurationID and ErpDocumentType=@kennzeichen";
        return man.MainDevice.QueryFirstOrDefault<DocumentTypeMappingItem>(statement, new { archiveConfigurationID, kennzeichen });
    }
}

public class DocumentTypeMappingItem
{
    public int ArchiveConfigurationID { get; set; } 
    public string ErpDocumentType { get; set; } 
    public string MappedDocumentType { get; set; }
    
    /// <summary>
    /// Nullable, so a row with no value in this column still maps.
    /// </summary>
    public int? UseIndexRecordSource { get; set; } 

} 
