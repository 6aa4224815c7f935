/*
 * Runs the stored procedures registered for a Belegart event and collects one result per
 * procedure. GetEvents reads the active procedures for the mandant, the event name and the
 * Kennzeichen or '*', in Priority order. ProcessBelegartEvent then asks SQL Server for the
 * parameter names of each procedure. It fills them from the request's user-defined fields or from
 * properties with the same name, and calls the procedure within the given transaction.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data {
  /// <summary>
  /// Row shape for GetEvents, which selects only Mandant, Kennzeichen, Priority, Event and
  /// StoredProcedure, so EventId, Matchcode and Parameter keep their defaults there.
  /// </summary>
  public class MdeBelegartenEventItem {
    public MdeBelegartenEventItem() {
    }
    public int EventId { get; set; }
    public short Mandant { get; set; }
    public string Kennzeichen { get; set; }
    public short Priority { get; set; }
    public string Matchcode { get; set; }
    public string Event { get; set; }
    public string Parameter { get; set; }
    public string StoredProcedure { get; set; }
  }

  /// <summary>
  /// Input for ProcessBelegartEvent. EventName, Mandant and Kennzeichen choose the procedures, and
  /// every property can supply a parameter value when its name matches a procedure parameter name
  /// exactly, including case.
  /// </summary>
  public class MdeBelegartenEventRequest {
    public string Input { get; set; }
    public string Output { get; set; }
    public string EventName { get; set; }
    public short Mandant { get; set; }
    public string Kennzeichen { get; set; }
    public int SessionID { get; set; }
    public string MachineID { get; set; }

    public long MdeBelID { get; set; }
    public short Geschaeftsjahr { get; set; }
    public string Standort { get; set; }
    public string Arbeitsplatz { get; set; }
    public int FaBelID { get; set; }
    public int FaBelPosID { get; set; }

    public string Arbeitsgangnummer { get; set; }
    public string Empfaenger { get; set; }

    public int? MdeBelPosID { get; set; }
    public string Artikelnummer { get; set; }
    public int? AuspraegungID { get; set; }
    public long? Versandeinheit { get; set; }
    public short? Belegjahr { get; set; }
    public decimal? Menge { get; set; }
    public decimal? IstMenge { get; set; }
    public short? PosType { get; set; }
    public string SollMachineID { get; set; }
    public int? SollSessionID { get; set; }
    public long? SollMdeBelID { get; set; }
    public int? SollMdeBelPosID { get; set; }
    public string SollArtikelnummer { get; set; }
    public int? SollAuspraegungID { get; set; }
    public decimal? RestMenge { get; set; }
    public int? LagerPlatzID { get; set; }
    public int? HerkunftsLPKennung { get; set; }
    public string Charge { get; set; }
    public string Seriennummer { get; set; }
    public decimal? ColliGewicht { get; set; }
    public string MdeErfasser { get; set; }
    public string Bezeichnung2 { get; set; }
    public string Bezeichnung3 { get; set; }
    public string Bezeichnung4 { get; set; }
    public string Bezeichnung5 { get; set; }
    public string Bezeichnung6 { get; set; }
    public string Bezeichnung7 { get; set; }
    public string Sprache { get; set; }
    public DateTime? Verfallsdatum { get; set; }
    public string OnlineProduktionKopfArtikel { get; set; }
    public int? OnlineProduktionKopfAuspraegungId { get; set; }
    public decimal? OnlineProduktionKopfMenge { get; set; }
    public int? Vorgang { get; set; }
    public string ChargeExtern { get; set; }
    public string Ladungstraeger { get; set; }
    public decimal? Bruttogewicht { get; set; }
    public decimal? Nettogewicht { get; set; }
    public decimal? Taragewicht { get; set; }
    public decimal? Laenge { get; set; }
    public decimal? Breite { get; set; }
    public decimal? Hoehe { get; set; }
    public int? AnzahlLagen { get; set; }
    public int? AnzahlIEKartonProLage { get; set; }

    /// <summary>
    /// A user-defined field takes precedence over a property when both match a parameter name.
    /// </summary>
    public belnetor.Data.UserDefinedFieldsCollection UserDefinedFields { get; set; }

    public string LabelCaption1 { get; set; }
    public string LabelCaption2 { get; set; }
    public string Label1 { get; set; }
    public string Label2 { get; set; }
    public int? Label1Id { get; set; }
    public int? Label2Id { get; set; }

    public string Bereich { get; set; }
  }

  public static class MdeBelegartenEventData {
    public static IEnumerable<MdeBelegartenEventItem> GetEvents(IDbConnection conn, IDbTransaction trans, short manId, string kennzeichen, string eventName) {
      // Grouping merges a Kennzeichen-specific row and a '*' row that share Priority, Event and
      // StoredProcedure, so such a procedure runs only once.
      string sql = "select Mandant, Max(Kennzeichen) Kennzeichen, Priority, Event, StoredProcedure from abaMdeBelegartenEvents with (readuncommitted)"
        + " where Mandant = @manId and (Kennzeichen = @kennzeichen or Kennzeichen = '*') and Event = @eventName and Aktiv = -1"
        + " group by Mandant, Priority, Event, StoredProcedure "
        + " order by priority ";
      return conn.Query<MdeBelegartenEventItem>(sql, new { manId, kennzeichen, eventName }, transaction: trans);
    }


    public static IEnumerable<T> ProcessBelegartEvent<T>(IDbConnection conn, IDbTransaction trans, MdeBelegartenEventRequest request) {
      var resultList = new List<T>();
      // The request's public properties are read once here and searched by name for every
      // parameter.
      var prms = request.GetType().GetProperties();
      var events = GetEvents(conn, trans, request.Mandant, request.Kennzeichen, request.EventName);
      // When no event is registered, no further query runs and an empty list is returned.
      if (!events.Any()) {
        return resultList;
      }
      foreach (var evItem in events) {
        try {
          // Reads the parameter names from sys.parameters, so this works only on SQL Server. The
          // query runs in the transaction.
          string sqlParam = "select p.name ParameterName FROM sys.parameters p where p.object_id = OBJECT_ID(@spName)";
          var prmItems = conn.Query<string>(sqlParam, new { spName = evItem.StoredProcedure }, transaction: trans)
            .Select(a => a.Substring(1)); // remove '@'
          var p = new DynamicParameters();
          foreach (var prm in prmItems) {
            if (request.UserDefinedFields != null && request.UserDefinedFields.Contains(prm)) {
              UserDefinedField fld = request.UserDefinedFields[prm.ToLowerInvariant()];
              object value;
              // Integer fields are read as short and Long fields as int; an unknown type throws
              // and ends the whole run.
              switch (fld.Type) {
                case UserDefinedFieldTypEnum.Boolean:
                  value = ELBELORBoolConverter.ToELBELORBool(fld.Value);
                  break;
                case UserDefinedFieldTypEnum.Datum:
                  value = fld.GetValue<DateTime>();
                  break;
                case UserDefinedFieldTypEnum.Integer:
                  value = fld.GetValue<short>();
                  break;
                case UserDefinedFieldTypEnum.Long:
                  value = fld.GetValue<int>();
                  break;
                case UserDefinedFieldTypEnum.Decimal:
                  value = fld.GetValue<decimal>();
                  break;
                case UserDefinedFieldTypEnum.Text:
                  value = fld.GetString();
                  break;
                default:
                  throw new NotSupportedException($"Unknown Type for userdefined field {fld.Field}");
              }
              p.Add(prm, value);
            } else {
              // A parameter with neither a matching field nor a matching property is left out of
              // the call.
              PropertyInfo prop = prms.FirstOrDefault(pi => pi.Name == prm);
              if (prop != null) {
                p.Add(prm, prop.GetValue(request));
              }
            }
          }
          T result;
          // The first row is mapped to T, and when there is no row default(T) is still added, so
          // the list holds one entry per event in Priority order.
          result = conn.QueryFirstOrDefault<T>(evItem.StoredProcedure, p, transaction: trans, commandType: CommandType.StoredProcedure);
          resultList.Add(result);
        } catch {
          throw;
        }
      }
      return resultList;
    }
  }
}
