/*
 * Sets new release statuses on lots (Chargen) and pallets for each reference of an MDE document.
 * Initialize reads the target status, two switches and a default reason from named parameters of
 * the document type's command. Executing walks every reference, resolves and validates a reason
 * from its parent position, then builds one command item per lot and/or per pallet and passes each
 * to SetFreigabeStatus on a FreigabeManager. FreigabeCommand converts the configured status into
 * the command sent with every item.
 */
using belnetor.Mde;
using belnetor.RENROZO;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System.Linq;
using belnetor.Shared.Data;
using FreigabeStatusCommand = belnetor.RENROZO.FreigabeStatusCommand;
using ChargeData = belnetor.RENROZO.Chargen.ChargeData;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    /// <summary>
    /// Summary description for PalFreigabe.
    /// </summary>
    public class PalFreigabe : MdeBuildBase, IMdeBuildEnginePaletten
	{
		#region Fields
		/// <summary>
		/// Read once in Initialize; it selects the command mapping, the user field that supplies
		/// the reason, and the list the reason is checked against.
		/// </summary>
		private FreigabeStatus _freigabestatus;
		private bool _chargenStatusAendern;
		private bool _palettenStatusAendern;
		/// <summary>
		/// Used unchanged for Frei, Gesichtet and NichtFreigabepflichtig, and as the fallback when
		/// the position has no matching user field.
		/// </summary>
		private int _grund;
		#endregion

		#region Properties

		/// <summary>
		/// Gibt den FRfreigabe Command zurück
		/// </summary>
		public FreigabeStatusCommand FreigabeCommand
		{
			get
			{
				// Frei and NichtFreigabepflichtig both map to Freigeben, and any status not listed
				// here also falls back to Freigeben.
				switch (_freigabestatus)
				{
					case FreigabeStatus.Frei:
					case FreigabeStatus.NichtFreigabepflichtig:
						return FreigabeStatusCommand.Freigeben;
					case FreigabeStatus.Gesperrt:
						return FreigabeStatusCommand.Sperren;
					case FreigabeStatus.Gesichtet:
						return FreigabeStatusCommand.Sichten;
					case FreigabeStatus.Sonderfreigabe:
						return FreigabeStatusCommand.Sonderfreigabe;
					default:
						return FreigabeStatusCommand.Freigeben;
				}
			}
		}

		/// <summary>
		/// Der Palettenmanager.
		/// </summary>
		public PalettenManager PalettenManager { get; set; }
		#endregion

		#region Initialize
		/// <summary>
		/// Initialisiert den Build Vorgang.
		/// </summary>
		/// <param name="man">Der Mandant.</param>
		/// <param name="belegjahr">Das BelegJahr.</param>
		/// <param name="mdeBeleg">Der Mde Beleg.</param>
		/// <param name="errors">Die Errors.</param>
		/// <param name="autoVerarbeiten">Auto Verarbeiten status.</param>
		public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
		{
			base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

			PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);

			// The Int16 value is cast directly, so a number outside the enum is not rejected here
			// and reaches the default branches of both switches.
			_freigabestatus = (FreigabeStatus)ConversionHelper.ToInt16(Expression.GetParameter(MdeBelegart.Command, "FreigabeStatus"));
			_chargenStatusAendern = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "ChargenStatusAendern"));
			_palettenStatusAendern = ConversionHelper.ToBoolean(Expression.GetParameter(MdeBelegart.Command, "PalettenStatusAendern"));
			_grund = ConversionHelper.ToInt32(Expression.GetParameter(MdeBelegart.Command, "Grund"));
		}

		#endregion

		#region Ausführung
		/// <summary>
		/// Führt den Vorgang aus.
		/// </summary>
		protected override void Executing()
		{
			// Each reference is handled on its own, so a position with three references resolves
			// and validates its reason three times.
			foreach (var pos in VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen))
			{
				// Resolved before either switch is checked, so an invalid reason throws even when
				// neither lots nor pallets are to be changed.
				var grund = this.GetFreigabeCommandGrund(pos.Parent);

				// ü2555b. Falls vorhanden, die neuen Freigabestati aktualiseren
				if (_chargenStatusAendern)
				{
					// Fetched once per reference and reused for every lot lookup below, so those
					// reads run on the current connection and transaction.
					var conn = Mandant.MainDevice.RealConnection();
					var transa = Mandant.MainDevice.RealTransaction();

					foreach (string charge in pos.Chargen.Select(b => b.Charge))
					{
						string key = $"{pos.Parent.Artikelnummer}:{pos.Parent.AuspraegungID}:{charge}";
						// A lot queued in ChargenToInsertIfNotExists under this key is used before
						// the database is read; if neither source finds it, the old status is sent
						// as NichtFreigabepflichtig.
						var ch = ChargenToInsertIfNotExists.ContainsKey(key) ? ChargenToInsertIfNotExists[key] : ChargeData.Get(conn, Mandant.Id, pos.Parent.Artikelnummer, pos.Parent.AuspraegungID, charge, transa);

						var cmdChg = new belnetor.RENROZO.Chargen.FreigabeCommandItem
						{
							Mandant = Mandant.Id,
							Artikelnummer = pos.Parent.Artikelnummer,
							AuspraegungId = pos.Parent.AuspraegungID,
							Benutzer = VorbereiteterBeleg.MdeErfasser,
							Charge = charge,
							FreigabeStatus = ch != null ? ch.abaFreigabeStatus : FreigabeStatus.NichtFreigabepflichtig,
							FreigabeStatusNeu = this.FreigabeCommand,
							StatusBenutzer = VorbereiteterBeleg.MdeErfasser,
							StatusDatum = VorbereiteterBeleg.Belegdatum,
							Grund = grund,
                            ReQueryNewStatus = true
						};

						// A new manager is created for each lot, whereas the pallet branch below
						// shares one manager across all pallets of the reference.
						var freigabeManagerChg = new FreigabeManager(Mandant);
						freigabeManagerChg.SetFreigabeStatus(cmdChg);
					}
				}

				if (_palettenStatusAendern)
				{
					var freigabeManager = new FreigabeManager(Mandant);
					foreach (var pal in pos.Paletten)
					{
						// Unlike the lot command, this item carries no current status and sets
						// ReQueryNewStatus to false.
						var cmdPal = new belnetor.RENROZO.Paletten.FreigabeCommandItem
						{
							Mandant = Mandant.Id,
							Versandeinheit = pal.Versandeinheit,
							BelegJahr = pal.Belegjahr,
							Benutzer = VorbereiteterBeleg.MdeErfasser,
							FreigabeStatusNeu = this.FreigabeCommand,
							StatusBenutzer = VorbereiteterBeleg.MdeErfasser,
							StatusDatum = VorbereiteterBeleg.Belegdatum,
							Grund = grund,
						    ReQueryNewStatus = false
						};

						freigabeManager.SetFreigabeStatus(cmdPal);
					}
				}
			}
		}

        /// <summary>
        /// For Gesperrt, USER_Sperrgrund is preferred, then USER_FreigabeStatusGrund, then _grund;
        /// Sonderfreigabe works the same way with USER_SonderfreigabeGrund first. Example: status
        /// Gesperrt, _grund 0, and only USER_FreigabeStatusGrund = 3 present gives 3, which must
        /// then be a known Sperrgrund.
        /// </summary>
        private int GetFreigabeCommandGrund(MdeBelegPosition mdePos)
        {
            int freigabeCommandGrund = _grund;
            switch (_freigabestatus)
            {
                case FreigabeStatus.Frei:
                case FreigabeStatus.Gesichtet:
                case FreigabeStatus.NichtFreigabepflichtig:
                    // Returning here skips the validation at the end, so these statuses accept any
                    // reason.
                    return freigabeCommandGrund;
                case FreigabeStatus.Gesperrt:
                    if (mdePos.UserDefinedFields.Contains("USER_Sperrgrund"))
                        freigabeCommandGrund = ConversionHelper.ToInt32(mdePos.UserDefinedFields["USER_Sperrgrund"].Value);
                    else if (mdePos.UserDefinedFields.Contains("USER_FreigabeStatusGrund"))
                        freigabeCommandGrund = ConversionHelper.ToInt32(mdePos.UserDefinedFields["USER_FreigabeStatusGrund"].Value);
                    break;
                case FreigabeStatus.Sonderfreigabe:
                    if (mdePos.UserDefinedFields.Contains("USER_SonderfreigabeGrund"))
                        freigabeCommandGrund = ConversionHelper.ToInt32(mdePos.UserDefinedFields["USER_SonderfreigabeGrund"].Value);
                    else if (mdePos.UserDefinedFields.Contains("USER_FreigabeStatusGrund"))
                        freigabeCommandGrund = ConversionHelper.ToInt32(mdePos.UserDefinedFields["USER_FreigabeStatusGrund"].Value);
                    break;
            }

            // A failure throws OfficeLineException 25020, which stops Executing for all remaining
            // references.
            if (!ValidateFreigabeCommandGrund(freigabeCommandGrund))
				throw new OfficeLineException(25020, $"Grund '{freigabeCommandGrund}' für Freigabe-Status nicht vorhanden.");

            return freigabeCommandGrund;
        }

        /// <summary>
        /// Überprüft ob der Grund für den Freigabe Command vorhanden ist
        /// </summary>
        /// <param name="grund">Der Grund</param>
        /// <returns>True wenn der Grund vorhanden ist, sonst false.</returns>
        private bool ValidateFreigabeCommandGrund(int grund)
		{
			// Gesperrt reasons must appear in the client's Sperrgründe and Sonderfreigabe reasons
			// in its Sonderfreigaben; both lists are queried again on every call.
			switch (_freigabestatus)
			{
				case FreigabeStatus.Gesperrt:
					if (!ChargeSperrgrundData.GetSperrgrunde(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id).Any(b => b == grund)) { return false; }

					break;
				case FreigabeStatus.Sonderfreigabe:
					if (!ChargeSonderfreigabeData.GetSonderFreigaben(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id).Any(b => b == grund)) { return false; }
					break;
			}

			return true;
		}
		#endregion
	}
}
