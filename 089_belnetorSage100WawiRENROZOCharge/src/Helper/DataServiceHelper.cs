using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.SData.Syndication;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper
{
	/// <summary>
	/// Hilfs-Klasse um Standard-Dataservices in der Oblib zu erstellen.
	/// </summary>
	public static class DataServiceHelper
	{
		/// <summary>
		/// Erstellt einen RepresentationInformationBuilder, der alle erwartenden Blöcker im 
		/// DataServicecontainer (u.a. in SDataService und ApplicationContext) enthält.
		/// Somit ist sichergestellt, dass auf alle NamedParameter der Blöcke und Steps im Stammdatenservice zugegriffen werden kann.
		/// Die entsprechende Property muss in der DataServiceInfo des Stammdatenservice gesetzt werden:
		///   "DataServiceInfo.RepresentationInformationBuilder = DataServiceHelper.CreateRepresentationInformationBuilder(...)"
		/// </summary>
		/// <param name="metadataAsDataStructure">Datenstruktur der Metadaten</param>
		/// <param name="metadataDataEditPart">Metadaten, beschrieben als DataEditPart (Block Kopfdaten)</param>
		/// <returns></returns>
		public static RepresentationInformationBuilder CreateRepresentationInformationBuilder(bool allFieldsAsDisabled, DataStructure metadataAsDataStructure, DataEditPart metadataDataEditPart)
		{
			// Fields added to the builder here decide which fields report placeholders can see and
			// which ones users can edit.
			RepresentationInformationBuilder builder = new RepresentationInformationBuilder();
			// Lookup-Table von Typen erstellen -Metadaten in DataStructure
			// Das ist notwendig, weil die Properties, der DataStructure, readonly gesetzt werden können 
			// im Gegensatz zu deziert gesetzten Typ-Properties im DataEditPartField
			Dictionary<string, DataStructureField> types = metadataAsDataStructure.Fields.ToDictionary(f => f.Name);

			// A field is marked hidden, disabled and read-only independently, so one field can be
			// in several lists.
			foreach (var dataEditPartField in metadataDataEditPart.Fields)
			{
				// Versteckte Felder nicht in die Liste geben!
				// Ansonsten versuchen die Platzhalter der Berichte darauf zuzugreifen!
				if (dataEditPartField.Visibility == Visibility.TotallyHidden)
					continue;
				// Über interne Radio-Buttons als HiddenFields werden Panels mit diesen Radio-Buttons bei Verwendung im Qualifier dann in einer Gruppierung angezeigt,
				// ohne HiddenFields wurden diese bislang nicht als Fields in das RepresentationInformation aufgenommen, so daß es bei der Defintion 
				// Platzhaltern von Seagate-Reports bislang log-Meldungen gab:
				// "TagName der Datenstruktur keiner der Businwesselement bekannt: XXXXXRabattstaffelQualifier'
				if (dataEditPartField.Visibility != Visibility.Visible)
					builder.AddHiddenFields(dataEditPartField.Name);

				// allFieldsAsDisabled disables every non-hidden field except this single named
				// exception.
				if (allFieldsAsDisabled || dataEditPartField.IsDisabled)
				{
					// XXXXXIstAbschlussEndgueltig macht Probleme, Feld soll sowieso Readonly sein, darum keine weiteren Restriktionen
					if ((string.CompareOrdinal(dataEditPartField.Name, "XXXXXIstAbschlussEndgueltig") == 0))
					{ /* Standard oder kein Problem */}
					else
						builder.AddDisabledFields(dataEditPartField.Name);
				}

				DataStructureField type;
				// Fields missing from the data structure keep only the hidden and disabled
				// settings.
				if (types.TryGetValue(dataEditPartField.Name, out type))
				{
					if ((type != null) && type.IsReadOnly)
						builder.AddReadOnlyFields(dataEditPartField.Name);
				}

			}
			return builder;
		}
	}
}
