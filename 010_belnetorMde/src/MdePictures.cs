/*
 * Holds the row types for MDE document pictures, abaTmpMdeBelegeLagerbestand rows, load-carrier
 * and colli references, and document-type settings, plus static helpers that read and write them
 * through Dapper on a caller-supplied connection and transaction. The picture, load-carrier and
 * colli helpers pick one of three tables from TableMode: Archiv, Historie, or the standard table
 * for any other value. The abaTmpMdeBelegeLagerbestand rows follow a set order: rows are built by
 * the document query or loaded by key, then stored with Save, which records their database IDs in
 * IdList. The later flag updates match rows only through those IDs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Mde
{    
    /// <summary>
    /// Picture row identified by Mandant, MachineID, SessionID and MdeBelID. VerursacherTyp and
    /// VerursacherKeys are marked SqlIgnoreProperty and only feed ToSage100Picture.
    /// </summary>
    public class MdeBelegBild
    {
        public int Id { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public int SessionID { get; set; }
        public long MdeBelID { get; set; }
        public Int32 MdeBelPosID { get; set; }
        public Byte[] Bild { get; set; }
        public MdeBildTyp BildTyp { get; set; }
        public string BildText { get; set; }
        public int AenderungsNr { get; set; }

        /// <summary>
        /// Copied unchanged into the Verursachertyp of every MdePictureSage100 that
        /// ToSage100Picture builds.
        /// </summary>
        [SqlIgnoreProperty]
        public MdeBildVerursacherTyp VerursacherTyp { get; set; }                    

        /// <summary>
        /// MemberwiseClone is shallow, so the clone shares the same Bild byte array and the same
        /// VerursacherKeys dictionary and lists with the original.
        /// </summary>
        internal MdeBelegBild Clone()
        {
            return (MdeBelegBild)this.MemberwiseClone();
        }

        /// <summary>
        /// Expands one picture into one item per key that has no sub ids, plus one item per sub id
        /// for the other keys. For example, VerursacherKeys {5: [], 7: [1, 2]} yields three items:
        /// (5, no sub id), (7, 1) and (7, 2). An empty dictionary yields an empty list. Every item
        /// references the same Bild array.
        /// </summary>
        public List<MdePictureSage100> ToSage100Picture()
        {
            var items = new List<MdePictureSage100>();
            foreach (var belid in this.VerursacherKeys.Keys)
            {
                // An empty list produces one item whose VerursacherSubId is left unset. A null
                // list makes Any throw ArgumentNullException.
                if (VerursacherKeys[belid].Any() == false)
                    items.Add(new MdePictureSage100()
                    {
                        Mandant = Mandant,
                        MdeBildId = Id,
                        BildTyp = BildTyp,
                        Verursachertyp = VerursacherTyp,
                        VerursacherId = belid,
                        Bild = Bild,
                        BildText = BildText
                    });
                else
                {
                    // Adds one item per entry in list order. A duplicate sub id produces a
                    // duplicate item.
                    VerursacherKeys[belid]
                        .ForEach(belPosId => items.Add(new MdePictureSage100()
                        {
                            Mandant = Mandant,
                            MdeBildId = Id,
                            BildTyp = BildTyp,
                            Verursachertyp = VerursacherTyp,
                            VerursacherId = belid,
                            VerursacherSubId = belPosId,
                            Bild = Bild,
                            BildText = BildText
                        }));
                }
            }

            // Item order follows the dictionary's enumeration order, and within each key the order
            // of its list.
            return items;
        }

        /// <summary>
        /// Maps each VerursacherId to its VerursacherSubIds. It starts as an empty dictionary, so
        /// ToSage100Picture can run on a new instance without null checks.
        /// </summary>
        [SqlIgnoreProperty]
        public Dictionary<int, List<int>> VerursacherKeys { get; set; } = new Dictionary<int, List<int>>();
    }

    /// <summary>
    /// Converts the MDE reference lists into the collection types used for position items, keeping
    /// their order.
    /// </summary>
    public static class BelegListsExtensions
    {
        public static ChargePositionItemCollection ToChargePositionItemCollection(this List<MdeBelegPositionReferenzCh> chargen)
        {
            var items = new ChargePositionItemCollection();
            foreach (var mdeBelegPositionReferenzCh in chargen)
            {
                // A null Menge becomes 0 through GetValueOrDefault, so a missing quantity is
                // passed on as zero rather than rejected.
                items.Add(new ChargePositionItem()
                {
                    Charge = mdeBelegPositionReferenzCh.Charge,
                    Menge = mdeBelegPositionReferenzCh.Menge.GetValueOrDefault()
                });
            }
            return items;
        }

        public static SeriennummerPositionItemCollection ToSeriennummerPositionItemCollection(this List<MdeBelegPositionReferenzSn> serien)
        {
            var items = new SeriennummerPositionItemCollection();
            foreach (var mdeBelegPositionReferenzSn in serien)
            {
                // Only the serial number is carried over. The other reference fields are dropped.
                items.Add(new SeriennummerPositionItem()
                {
                    Seriennummer = mdeBelegPositionReferenzSn.Seriennummer
                });
            }

            return items;
        }
    }

    public class MdeBelegLagerbestand
    {
        public MdeBelegLagerbestand()
        {
            // Starts IdList empty, so Get and Save can append to it without a null check.
            this.IdList = new List<int>();
        }
        /// <summary>
        /// Set from the identity on insert by Save. Rows from the document query leave it at 0.
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        /// Dapper kann nicht mit IntList umgehen
        /// </summary>
        public List<int> IdList { get; set; }
        /// <summary>
        /// Builds a new array on each read, so it always mirrors IdList at the moment Dapper reads
        /// the parameters.
        /// </summary>
        public int[] IdArray => this.IdList.ToArray();

        // Feldliste mit zu beachtem LAGERBESTAND - MDE-Beleg -  eingelesenen Referenzen und Beleginfos
        public int ConnID { get; set; }
        public short Mandant { get; set; }
        public long MdeBelID { get; set; }
        public string MachineId { get; set; }
        public int SessionId { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Bezeichnung1 { get; set; }
        /// <summary>
        /// For rows from the document query, this value is chosen by Bestandswirkung, as the query
        /// shows.
        /// </summary>
        public int? LagerplatzId { get; set; }
        public decimal? MengeBasis { get; set; }
        public string Basismengeneinheit { get; set; }
        public short? DezimalstellenBasis { get; set; }
        public string Charge { get; set; }
        public decimal? MengeBasisCharge { get; set; }
        public decimal? MengeBasisPal { get; set; }
        public string Seriennummer { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public int? StID { get; set; }

        public decimal? LagerbestandChargeMengeBasis { get; set; }
        public decimal? LagerbestandSeriennummerMengeBasis { get; set; }
        public decimal? LagerbestandMengeBasis { get; set; }
        /// <summary>
        /// Written only by UpdateLagerbestandKennzeichen, together with the three Lagerbestand
        /// quantities above.
        /// </summary>
        public bool? LagerbestandVorhanden { get; set; }
        /// <summary>
        /// Written with Fehlertext by UpdateVerarbeitetKennzeichen.
        /// </summary>
        public bool IstGebucht { get; set; }
        public string Fehlertext { get; set; }


        /// <summary>
        /// Formats the document key. For example, MachineId "M1", SessionId 4 and MdeBelID 17 give
        /// "MachineID:=M1; SessionID:=4; MdeBelID:=17". A null MachineId prints as empty, and
        /// Mandant is not included.
        /// </summary>
        public string ToParameterString()
        {
            return string.Format("MachineID:={0}; SessionID:={1}; MdeBelID:={2}"
                , this.MachineId
                , this.SessionId
                , this.MdeBelID);
        }
    }

    /// <summary>
    /// Load-carrier row of a document position with user-defined fields. Insert writes it through
    /// GetDynamicParameters instead of its plain properties.
    /// </summary>
    public class MdeBelegPositionLadungstraeger: UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName
        {
            get { return "MDE-Belegposition-Ladungstraeger"; }
        }

        public int AenderungsNr { get; set; }

        /// <summary>
        /// Marked SqlIgnoreProperty, unlike the key fields below.
        /// </summary>
        [SqlIgnoreProperty]
        public Guid RowGuid { get; set; }
        public Int16 Mandant { get; set; }
        public string MachineID { get; set; }
        public Int32 SessionID { get; set; }
        public long MdeBelID { get; set; }
        public Int32 MdeBelPosID { get; set; }
        public string Ladungstraeger { get; set; }
        public Int16 Typ { get; set; }
        public bool IstHauptLadungstraeger { get; set; }
        public Int32 Anzahl { get; set; }
        public Decimal? Gewicht { get; set; }

        /// <summary>
        /// Hides the base Clone with new. MemberwiseClone is shallow, so any reference-type state,
        /// including state held by the base class, is shared with the clone.
        /// </summary>
        internal new MdeBelegPositionLadungstraeger Clone()
        {
            return (MdeBelegPositionLadungstraeger)this.MemberwiseClone();
        }
    }

    /// <summary>
    /// Colli reference row of a document position. Parent and Parameters are marked
    /// SqlIgnoreProperty and travel only in memory.
    /// </summary>
    public class MdeBelegPositionReferenzColli
    {
        public int AenderungsNr { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public int SessionID { get; set; }
        public long MdeBelID { get; set; }
        public int MdeBelPosID { get; set; }
        public int ReferenzBelPosID { get; set; }
        public int ReferenzBelPosStID { get; set; }
        public int ReferenzColliID { get; set; }
        public string Charge { get; set; }
        public string Seriennummer { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public int? StID { get; set; }

        public string GRAI { get; set; }
        public decimal? Menge { get; set; }

        [SqlIgnoreProperty]
        public MdeBelegPositionReferenz Parent { get; set; }

        /// <summary>
        /// Adds the key or overwrites its value, so setting a name twice keeps the last value. The
        /// value is stored as object, and its static type T is not recorded.
        /// </summary>
        public void SetParameter<T>(String name, T prm)
        {
            if (Parameters.ContainsKey(name))
                Parameters[name] = prm;
            else
                Parameters.Add(name, prm);
        }

        /// <summary>
        /// Returns default(T) for a missing key or a stored null. Otherwise it casts the stored
        /// object to T. A boxed value must match T exactly: after SetParameter("x", 5),
        /// GetParameter&lt;int&gt;("x") returns 5, but GetParameter&lt;long&gt;("x") throws
        /// InvalidCastException.
        /// </summary>
        public T GetParameter<T>(String name)
        {
            if ((Parameters.ContainsKey(name) && (Parameters[name] == null)))
                //AUSNAHMEREGEL: MUSS, da INPUTER mit NULL rufen, falls Parameter nicht gefunden wird. Somit wird default und/oder anders diagnostiziert.
                return default(T);
            else if (Parameters.ContainsKey(name))
                return (T)Parameters[name];
            else
                return default(T);
        }

        /// <summary>
        /// The setter is private, so only Clone replaces this dictionary. Everything else changes
        /// its entries.
        /// </summary>
        [SqlIgnoreProperty]
        public Dictionary<String, object> Parameters { get; private set; } = new Dictionary<String, object>();

        internal MdeBelegPositionReferenzColli Clone(MdeBelegPositionReferenz parent = null)
        {
            // This is a shallow copy with its own Parameters dictionary. Parent is replaced by the
            // given parent, which is null when omitted.
            var cloned = (MdeBelegPositionReferenzColli)this.MemberwiseClone();
            // Only the dictionary is new. The values inside it are the same object references as
            // in the original.
            cloned.Parameters = new Dictionary<String, object>(Parameters);
            cloned.Parent = parent;
            return cloned;
        }

    }
        

    /// <summary>
    /// Reads and inserts MdeBelegBild rows in the standard, history or archive picture table.
    /// </summary>
    public static class MdeBelegeBilderData
    {
        public const string TableBelegeBilder = "abaMdeBelegeBilder";
        public const string TableBelegeBilderHistorie = "abaMdeHistorieBelegeBilder";
        public const string TableBelegeBilderArchiv = "abaMdeArchivBelegeBilder";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        /// <summary>
        /// Any TableMode other than Archiv or Historie, Standard included, maps to the standard
        /// table.
        /// </summary>
        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv: return TableBelegeBilderArchiv;
                case TableMode.Historie: return TableBelegeBilderHistorie;
                default: return TableBelegeBilder;
            }
        }

        public static IEnumerable<MdeBelegBild> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, Int32 sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            // Only the table name is interpolated, and it comes from the constants above. The key
            // values are passed as parameters. The readuncommitted hint lets the read see rows
            // that other transactions have not committed.
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";
            var result = conn.Query<MdeBelegBild>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
            return result;
        }

        //Erweiterung wegen Mehrfachinsert ImageAuto der gleichen Belegnummer
        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegBild item, TableMode saveMode)
        {
            // A picture with Id 0 is skipped without any message or exception, even in Standard
            // mode, where the ID column is not written.
            if (item.Id == 0)
               return;

            var tableName = GetModeTable(saveMode);
            // Builds the columns to leave out. Archiv gives null, so every column is written.
            // Historie gives "AenderungsNr". Standard appends to it and gives "AenderungsNr, ID".
            var skip = saveMode == TableMode.Archiv ? null : "AenderungsNr";

            if (saveMode == TableMode.Standard)
                skip += ", ID";
            var sqlInsert = SqlBuilder.GetSqlInsertString<MdeBelegBild>(conn, trans, tableName, skipProperties: skip);
            // Dapper takes the parameter values from the item's properties of the same names.
            conn.Execute(sqlInsert, item, trans);
        }
    }

    public static class MdeBelegeLagerbestandData
    {        
        /// <summary>
        /// Loads rows by key. Comparing isnull(..., '') makes a null and an empty Charge or
        /// Seriennummer match each other. IdArray and IdList are passed as skipped properties to
        /// the select builder.
        /// </summary>
        public static IEnumerable<MdeBelegLagerbestand> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, MdeBelegLagerbestandKey key)
        {
            var clause = "Mandant = @manId and ConnID = @ConnId and Artikelnummer = @Artikelnummer and AuspraegungID = @AuspraegungId and LagerplatzID = @LagerplatzId and isnull(Charge, '') = isnull(@Charge, '') and isnull(Seriennummer, '') = isnull(@Seriennummer, '')";
            var sql = SqlBuilder.GetSqlSelectString<MdeBelegLagerbestand>(conn, trans, "abaTmpMdeBelegeLagerbestand", clause, "IdArray, IdList");

            var p = new
            {
                manId,
                key.ConnId,
                Artikelnummer = key.Artikelnummer,
                key.AuspraegungId,
                key.LagerplatzId,
                Charge = key.Charge,
                key.Seriennummer
            };

            var result = conn.Query<MdeBelegLagerbestand>(sql, p, trans);
            // Puts each row's own ID into its IdList, so the row can go straight into Save or the
            // Update methods. This works because Dapper's Query buffers by default, so the loop
            // changes the same objects that are returned.
            foreach (var item in result)
                item.IdList.Add(item.ID);
            return result;
        }
        
        /// <summary>
        /// Selektiert ein MdeBelegLagerbestand Objekt aus der DB.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="sessionId"></param>
        /// <param name="machineId"></param>
        /// <param name="mdeBelId"></param>
        /// <returns></returns>
        public static IEnumerable<MdeBelegLagerbestand> Get(IDbConnection conn, IDbTransaction trans, int connId, Int16 manId,  Int32 sessionId, string machineId, long mdeBelId)
        {
                
            // The CTE joins each document with its type, positions and articles, and left-joins
            // the charge, serial and pallet references. It keeps only articles with Lagerfuehrung
            // -1 and types with Bestandswirkung 0 or -1. LagerplatzId is HerkunftsLPKennung for 0.
            // For -1 it is LagerPlatzID when that is above 0, and HerkunftsLPKennung otherwise.
            // Charge and Seriennummer are kept only when Chargenpflicht or Nachweispflicht is 3,
            // and are null otherwise.
            var sql = $@"
                with MdeBeleg(ConnID, Mandant, MdeBelID, MachineId, SessionId, Artikelnummer, AuspraegungID, Bezeichnung1, LagerplatzId, MengeBasis, Charge, MengeBasisCharge, MengeBasisPal, Seriennummer, Versandeinheit, Belegjahr, StID, Basismengeneinheit, DezimalstellenBasis) as
                (select @connId as ConnID, mb.Mandant, mb.MdeBelID, mb.MachineId, mb.SessionId, mbp.Artikelnummer, mbp.AuspraegungID, mbp.Bezeichnung1
                       ,case ma.Bestandswirkung
                        when 0 then mbp.HerkunftsLPKennung
                        when -1 then
                            case
                                when isnull(mbp.LagerPlatzID, 0) > 0 then mbp.LagerPlatzID
                                else mbp.HerkunftsLPKennung
                            end
                       end as LagerplatzId
                       ,mbp.MengeBasis as MengeBasis
                    , case mbp.Chargenpflicht when 3 then mbpc.Charge else null end as Charge
                    , case mbp.Chargenpflicht when 3 then mbpc.Menge else null end as MengeBasisCharge
                    , mbpp.Menge AS MengeBasisPal
                    , case mbp.Nachweispflicht when 3 then mbps.Seriennummer else null  end as Seriennummer
                    , mbpp.Versandeinheit
                    , mbpp.Belegjahr
                    , mbpp.StID
                    , a.Basismengeneinheit
                    , a.DezimalstellenBasis
                from abaMdeBelege mb with(readuncommitted)
                    inner join abaMdeBelegarten ma with(readuncommitted) on mb.MdeBelegkennzeichen = ma.Kennzeichen
                    inner join abaMdeBelegePositionen mbp with(readuncommitted) on  mb.Mandant = mbp.Mandant
                                                                                    and mb.MdeBelID = mbp.MdeBelID
                                                                                    and mb.SessionID = mbp.SessionID
                                                                                    and mb.MachineID = mbp.MachineID
                    inner join ELBELORArtikel a with(readuncommitted) on mbp.Mandant = a.Mandant and mbp.Artikelnummer = a.Artikelnummer
                    left join abaMdeBelegePositionenReferenzCh mbpc with(readuncommitted) on mbp.Mandant = mbpc.Mandant
                                                                                                and mbp.MdeBelID = mbpc.MdeBelID
                                                                                                and mbp.SessionID = mbpc.SessionID
                                                                                                and mbp.MachineID = mbpc.MachineID
                                                                                                and mbp.MdeBelPosID = mbpc.MdeBelPosID
                    left join abaMdeBelegePositionenReferenzSn mbps with(readuncommitted) on mbp.Mandant = mbps.Mandant
                                                                                                and mbp.MdeBelID = mbps.MdeBelID
                                                                                                and mbp.SessionID = mbps.SessionID
                                                                                                and mbp.MachineID = mbps.MachineID
                                                                                                and mbp.MdeBelPosID = mbps.MdeBelPosID
                    left join abaMdeBelegePositionenReferenzPal mbpp with(readuncommitted) on mbp.Mandant = mbpp.Mandant
                                                                                                and mbp.MdeBelID = mbpp.MdeBelID
                                                                                                and mbp.SessionID = mbpp.SessionID
                                                                                                and mbp.MachineID = mbpp.MachineID
                                                                                                and mbp.MdeBelPosID = mbpp.MdeBelPosID
                where mb.Mandant = @manId and a.Lagerfuehrung = -1 and ma.Bestandswirkung in (0, -1) and mb.MdeBelID = @mdeBelId and mb.SessionID = @SessionId and mb.MachineID = @machineId)
                select ConnID
                    , Mandant
                    , MdeBelID
                    , MachineId
                    , SessionId
                    , Artikelnummer
                    , AuspraegungID
                    , Bezeichnung1
                    , LagerplatzId
                    , SUM(MengeBasis) AS MengeBasis
                    , Charge
                    , SUM(MengeBasisCharge) AS MengeBasisCharge
                    , SUM(MengeBasisPal) as MengeBasisPal
                    , Seriennummer
                    , Versandeinheit
                    , Belegjahr
                    , StID
                    , Basismengeneinheit
                    , DezimalstellenBasis
                from MdeBeleg 
                group by ConnID, Mandant, MdeBelID, MachineId, SessionId, Artikelnummer, AuspraegungID, Bezeichnung1, LagerplatzId, Charge, Seriennummer, Versandeinheit, Belegjahr, StID, Basismengeneinheit, DezimalstellenBasis
                order by Artikelnummer, LagerplatzId";

            // The outer select groups and sums the quantities. A position with MengeBasis 10 and
            // charges A (4) and B (6) gives two rows, each with MengeBasis 10, and with
            // MengeBasisCharge 4 and 6. ID is not selected, so every row has ID 0 and an empty
            // IdList, and Save inserts it.
            var result = conn.Query<MdeBelegLagerbestand>(sql, new { manId, connId, machineId, sessionId, mdeBelId }, trans);
            return result;
        }

        /// <summary>
        /// Upserts one row, matched by its IDs. For example, a row fresh from the document query
        /// has an empty IdList, so it is inserted, receives ID 42 and gets IdList [42]. A second
        /// Save then matches "ID in (42)". An IdList that holds only zeros also counts as new.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeBelegLagerbestand item)
        {
            var sqlStat = SqlBuilder.GetSqlUpsertString<MdeBelegLagerbestand>(conn, trans, "abaTmpMdeBelegeLagerbestand", "ID in @IdArray", skipProperties: "ID, IdArray, IdList");
            // The scalar result is ignored in this branch. Only the match on IdArray matters.
            if (item.IdList.Exists(i => i > 0))
                conn.ExecuteScalar(sqlStat, item, trans);
            else
            {
                // The SCOPE_IDENTITY select is appended so the same batch returns the identity of
                // the inserted row, which ExecuteScalar<int> reads as an int.
                sqlStat += $"; select SCOPE_IDENTITY();";
                item.ID = conn.ExecuteScalar<int>(sqlStat, item, trans);
                item.IdList.Add(item.ID);
            }
        }

        /// <summary>
        /// Löscht MeBelege (aus Tabelle "abaTmpMdeBelegeLagerbestand") zu einer Verbindung.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="connId">Verbindung im MDE-System</param>
        public static void Delete(IDbConnection conn, IDbTransaction trans, Int16 manId, int connId)
        {
            // Removes every row of the connection for this Mandant, across all sessions and
            // documents.
            var sql = "delete from abaTmpMdeBelegeLagerbestand where Mandant = @manId and ConnId = @connId";
            conn.Execute(sql, new { manId, connId }, trans);
        }

        public static void UpdateLagerbestandKennzeichen(IDbConnection conn, IDbTransaction trans, MdeBelegLagerbestand item)
        {
            // Changes only the four Lagerbestand columns of the rows in IdArray, within the item's
            // Mandant and ConnId. With an empty IdList, no row matches, so Save or a key Get must
            // run first.
            var sql = @"update abaTmpMdeBelegeLagerbestand set LagerbestandVorhanden = @LagerbestandVorhanden, LagerbestandMengeBasis = @LagerbestandMengeBasis
                        , LagerbestandChargeMengeBasis = @LagerbestandChargeMengeBasis, LagerbestandSeriennummerMengeBasis = @LagerbestandSeriennummerMengeBasis where Mandant = @Mandant and ConnId = @ConnId and ID in @IdArray";
            conn.Execute(sql, item, trans);
        }

        public static void UpdateVerarbeitetKennzeichen(IDbConnection conn, IDbTransaction trans, MdeBelegLagerbestand item)
        {
            // Like UpdateLagerbestandKennzeichen, it needs a filled IdList and writes only the
            // booking flag and error text.
            var sql = "update abaTmpMdeBelegeLagerbestand set IstGebucht = @IstGebucht, Fehlertext = @Fehlertext where Mandant = @Mandant and ConnId = @ConnId and ID in @IdArray";
            conn.Execute(sql, item, trans);
        }
    }

    /// <summary>
    /// Reads and inserts load-carrier rows in the standard, history or archive table chosen by
    /// TableMode.
    /// </summary>
    public static class MdeBelegePositionenLadungstraegerData
    {
        public const string TableBelegePositionenLadungstraeger = "abaMdeBelegePositionenLadungstraeger";
        public const string TableBelegePositionenLadungstraegerHistorie = "abaMdeHistorieBelPosLadungstraeger";
        public const string TableBelegePositionenLadungstraegerArchiv = "abaMdeArchivBelPosLadungstraeger";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        /// <summary>
        /// Any mode other than Archiv or Historie maps to the standard table.
        /// </summary>
        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv: return TableBelegePositionenLadungstraegerArchiv;
                case TableMode.Historie: return TableBelegePositionenLadungstraegerHistorie;
                default: return TableBelegePositionenLadungstraeger;
            }
        }

        public static IEnumerable<MdeBelegPositionLadungstraeger> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, Int32 sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";
            // Loads rows through QueryWithUserFields instead of plain Query, matching the
            // user-defined-field base class.
            var result = conn.QueryWithUserFields<MdeBelegPositionLadungstraeger>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
            return result;
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionLadungstraeger item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            // Archiv writes every column. Other modes skip AenderungsNr. No ID column is skipped
            // here.
            var skip = saveMode == TableMode.Archiv ? null : "AenderungsNr";
            var sqlInsert = SqlBuilder.GetSqlInsertString<MdeBelegPositionLadungstraeger>(conn, trans, tableName, skipProperties: skip);
            // Parameters come from GetDynamicParameters(null) instead of the object itself.
            conn.Execute(sqlInsert, item.GetDynamicParameters(null), trans);
        }
    }

    /// <summary>
    /// Reads and inserts colli reference rows in the standard, history or archive table chosen by
    /// TableMode.
    /// </summary>
    public static class MdeBelegePositionenReferenzColliData
    {
        public const string TableBelegePositionenReferenzColli = "abaMdeBelegePositionenReferenzCollis";
        public const string TableBelegePositionenReferenzColliHistorie = "abaMdeHistorieBelPosRefCollis";
        public const string TableBelegePositionenReferenzColliArchiv = "abaMdeArchivBelPosRefCollis";

        private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";

        /// <summary>
        /// Any mode other than Archiv or Historie maps to the standard table.
        /// </summary>
        public static string GetModeTable(TableMode mode)
        {
            switch (mode)
            {
                case TableMode.Archiv: return TableBelegePositionenReferenzColliArchiv;
                case TableMode.Historie: return TableBelegePositionenReferenzColliHistorie;
                default: return TableBelegePositionenReferenzColli;
            }
        }

        public static IEnumerable<MdeBelegPositionReferenzColli> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, Int32 sessionId, string machineId, long mdeBelId, TableMode mode)
        {
            var sql = $"select * from {GetModeTable(mode)} with (readuncommitted) where Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";
            // The rows come back with empty Parameters and a null Parent. Those fields are filled
            // only in memory.
            var result = conn.Query<MdeBelegPositionReferenzColli>(sql, new { Mandant = manId, SessionID = sessionId, MachineID = machineId, MdeBelID = mdeBelId }, trans);
            return result;
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, MdeBelegPositionReferenzColli item, TableMode saveMode)
        {
            var tableName = GetModeTable(saveMode);
            // Same rule as the other inserts: Archiv writes all columns, and other modes skip
            // AenderungsNr.
            var skip = saveMode == TableMode.Archiv ? null : "AenderungsNr";
            var sqlInsert = SqlBuilder.GetSqlInsertString<MdeBelegPositionReferenzColli>(conn, trans, tableName, skipProperties: skip);
            conn.Execute(sqlInsert, item, trans);
        }
    }

    /// <summary>
    /// Reads and writes the per-document-type user-field settings in abaMdeBelegartenUserFields.
    /// </summary>
    public static class MdeBelegartUserFieldsData
    {
        /// <summary>
        /// Returns the rows for every AnzeigeModus of this field.
        /// </summary>
        public static IEnumerable<MdeBelegartUserFieldsItem> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, string kennzeichen, string userClass, string userField)
        {
            var sql = "select * from abaMdeBelegartenUserFields with (readuncommitted) where Mandant = @Mandant and Kennzeichen = @kennzeichen and Class = @userClass and Field = @userField";
            var result = conn.Query<MdeBelegartUserFieldsItem>(sql, new { Mandant = manId, kennzeichen = kennzeichen, userClass = userClass, userField = userField }, trans);
            return result;
        }

        /// <summary>
        /// Narrows the search by AnzeigeModus and returns null when no row matches.
        /// </summary>
        public static MdeBelegartUserFieldsItem Get(IDbConnection conn, IDbTransaction trans, Int16 manId, string kennzeichen, string userClass, string userField, Int16 anzeigeModus)
        {
            var sql = "select * from abaMdeBelegartenUserFields with (readuncommitted) where Mandant = @Mandant and Kennzeichen = @kennzeichen and Class = @userClass and Field = @userField and AnzeigeModus = @anzeigeModus";
            var result = conn.QueryFirstOrDefault<MdeBelegartUserFieldsItem>(sql, new { Mandant = manId, kennzeichen = kennzeichen, userClass = userClass, userField = userField, anzeigeModus = anzeigeModus }, trans);
            return result;
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, MdeBelegartUserFieldsItem item)
        {
            // The upsert key includes AnzeigeModus, so Save cannot move a row to another mode.
            // UpdateAnzeigeModus does that.
            var clause = "Mandant = @Mandant and Kennzeichen = @Kennzeichen and Class = @Class and Field = @Field and AnzeigeModus = @AnzeigeModus";
            var sqlStat = SqlBuilder.GetSqlUpsertString<MdeBelegartUserFieldsItem>(conn, trans, "abaMdeBelegartenUserFields", clause);
            conn.Execute(sqlStat, item, trans);
        }

        public static void UpdateAnzeigeModus(IDbConnection conn, IDbTransaction trans, MdeBelegartUserFieldsItem item, Int16 anzeigeModusNeu)
        {
            // Finds the row by the item's current AnzeigeModus and sets it to the new value. The
            // item in memory keeps its old AnzeigeModus.
            var sql = "update abaMdeBelegartenUserFields set AnzeigeModus = @anzeigeModusNeu where Mandant = @Mandant and Kennzeichen = @Kennzeichen and Class = @Class and Field = @Field and AnzeigeModus = @AnzeigeModus";
            conn.Execute(sql, new {item.Mandant, item.Kennzeichen, item.Class, item.Field, item.AnzeigeModus, anzeigeModusNeu }, trans);
        }
    }

    public class MdeBelegartUserFieldsItem
    {
        public Int16 Mandant { get; set; }
        public string Kennzeichen { get; set; }
        public string Class { get; set; }
        public string Field { get; set; }
        public bool Aktiv { get; set; }
        public Int16 AnzeigeModus { get; set; }
    }

    public class MdeBelegartAnzeigegruppeItem
    {
        public int ID { get; set; }
        public Int16 Mandant { get; set; }
        public string Matchcode { get; set; }
        public string FarbeIdHex { get; set; }
        public Int16? SymbolTyp { get; set; }
        public Int16? AnzeigeIndex { get; set; }
        public bool Aktiv { get; set; }
    }

    /// <summary>
    /// Reads and writes display-group rows in abaMdeBelegartenAnzeigeGruppen.
    /// </summary>
    public static class MdeBelegartAnzeigegruppeData
    {
        public static MdeBelegartAnzeigegruppeItem Get(IDbConnection conn, IDbTransaction trans, Int16 manId, Int32 id)
        {
            // Returns null when no group with this ID exists for the Mandant.
            var sql = "select * from abaMdeBelegartenAnzeigeGruppen with (readuncommitted) where Mandant = @Mandant and ID = @id";
            var result = conn.QueryFirstOrDefault<MdeBelegartAnzeigegruppeItem>(sql, new { Mandant = manId, id}, trans);
            return result;
        }
        public static void Save(IDbConnection conn, IDbTransaction trans, MdeBelegartAnzeigegruppeItem item)
        {
            // The upsert matches on ID alone, without Mandant.
            var sqlStat = SqlBuilder.GetSqlUpsertString<MdeBelegartAnzeigegruppeItem>(conn, trans, "abaMdeBelegartenAnzeigeGruppen", "ID = @ID");
            conn.Execute(sqlStat, item, trans);
        }
    }

    public class MdeBelegartenFreigabeEinstellungenItem
    {
        public Int16 Mandant { get; set; }
        public string KtoGruppe { get; set; }
        public string Kto { get; set; }
        public Int16? Typ { get; set; }
        public string BelegartOLQuelle { get; set; }
        public string BelegartMde { get; set; }
        public string BelegartOLZiel { get; set; }
        public bool Aktiv { get; set; }
        public string Kommentar { get; set; }
        public int ID { get; set; }
        public string BelegartMdeZiel { get; set; }
    }

    /// <summary>
    /// Looks up the release setting that applies to an MDE document.
    /// </summary>
    public static class MdeBelegartenFreigabeEinstellungenData
    {
        /// <summary>
        /// Ermittelt aus den Freigabeeinstellungen eine passende Zeile,
        /// wobei hier nur für die Einstellungen für den MDE Beleg gesucht wird.
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="belegkennzeichenQuelle">Belegkennzeichen des Belegs, der zugeteilt werden soll.</param>
        /// <param name="empfaenger">Kleinster Kreis für den der Beleg zugeteilt werden soll (abaUser wenn möglich, ansonsten Gruppe "*")</param>
        /// <returns></returns>
        public static IEnumerable<MdeBelegartenFreigabeEinstellungenItem> Get(IDbConnection conn, IDbTransaction trans, Int16 manId, string belegkennzeichenQuelle, string empfaenger)
        {
            // Top 1 means the result holds at most one element. A null BelegartOLQuelle or Kto
            // works as a wildcard through isnull, and only active rows with BelegartMde '*'
            // qualify. In SQL Server, Kto DESC sorts nulls last, so a row with Kto "U1" wins over
            // a wildcard row when empfaenger is "U1". KtoGruppe only orders the rows and does not
            // filter them. A null empfaenger matches nothing.
            var sql = "select Top 1 * from abaMdeBelegartenFreigabeEinstellungen m with(readuncommitted) where m.Mandant = @manId and m.BelegartMde = '*' and isnull(m.BelegartOLQuelle, @belegkennzeichenQuelle) = @belegkennzeichenQuelle and isnull(m.Kto, @empfaenger) = @empfaenger and isnull(m.Aktiv, 0) = -1 ORDER BY Kto DESC, KtoGruppe DESC, BelegartOLQuelle DESC, BelegartMde DESC, BelegartOLZiel, BelegartMdeZiel ";
            var result = conn.Query<MdeBelegartenFreigabeEinstellungenItem>(sql, new { manId, belegkennzeichenQuelle, empfaenger }, trans);
            return result;
        }
    }
}
