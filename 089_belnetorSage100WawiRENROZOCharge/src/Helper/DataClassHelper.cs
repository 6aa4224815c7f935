/*
 * Checks an article number with its variant ID, or an analysis characteristic ID, against a
 * data-class lookup in the current client context, and writes the normalized values back through
 * the ref parameters. Each method builds a fresh DataClassLogic, initializes it for one lookup
 * class, passes the raw input, executes, then either copies the return values back or stores the
 * output's error message. Callers must read errorMessage to learn whether the ref values were
 * replaced.
 */
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;


namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper
{
	#region DataClasses

	public class DataClassHelper
	{
		/// <summary>
		/// Validiert die Artikelnummer & AuspraegungsID mit der Artikeldataclass aus dem aktuellen Mandaten
		/// </summary>
		/// <param name="artikelNr">ArtikelNr im belnetor-Format</param>
		/// <param name="variantenNr">Varianten ID für varianten-Artikel</param>
		/// <param name="errorMessage">Fehlermeldung</param>
		/// <param name="appContext">Applikationskontext</param>
		public static void DoArtikelnummerDataClassValidation(ref string artikelNr, ref int variantenNr, ref string errorMessage, ApplicationContext appContext)
		{
			// Cleared first so that a successful lookup reports no error; the two overloads below
			// do not reset it, so there it keeps whatever the caller passed in.
			errorMessage = null;

			DataClassLogic dcLogic = new DataClassLogic();
			dcLogic.InitByAccessClient(belnetor.Sage100.RealTimeData.AppDesignerConstants.AppDesignerSuchklassen.SageSystem.ClsArtikelvarianten, null, appContext);

			// The variant ID goes in as text in the second input slot, converted with the Int
			// simple type.
			DataClassExecuteIn input = new DataClassExecuteIn()
			{
				CurrentNumber = 0,
				InputValue1 = artikelNr,
				InputValue2 = Conversion.ToString(variantenNr, false, DataTypeSimple.Int),
				Usage = FieldUsage.NormalIn
			};
			DataClassExecuteOut output = new DataClassExecuteOut();

			dcLogic.Execute(input, output);

			if (String.IsNullOrEmpty(output.ErrorMessage))
			{
				artikelNr = output.ReturnValue;
				// An empty ReturnValue2 gives 0; a non-numeric one makes Convert.ToInt32 throw,
				// and this method has no catch, so the exception reaches the caller.
				variantenNr = !String.IsNullOrEmpty(output.ReturnValue2) ? Convert.ToInt32(output.ReturnValue2) : 0;
			}
			else
			{
				// On error, artikelNr and variantenNr keep the values the caller passed in.
				errorMessage = output.ErrorMessage;
				return;
			}
		}

		public static void DoAnalysenMerkmalDataClassValidation(ref string merkmalId, ref string errorMessage, ApplicationContext appContext)
		{
			// Exceptions from initialization or execution become errorMessage instead of
			// propagating.
			try
			{
				DataClassLogic dcLogic = new DataClassLogic();
				dcLogic.InitByAccessClient(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.AppDesigner.AppDesignerConstants.AppDesignerSuchklassen.RenrozoQsAnalysen.ClsAnalysenMerkmale, null, appContext);

				DataClassExecuteIn input = new DataClassExecuteIn()
				{
					CurrentNumber = 0,
					InputValue1 = merkmalId,
					Usage = FieldUsage.NormalIn
				};
				DataClassExecuteOut output = new DataClassExecuteOut();

				dcLogic.Execute(input, output);

				if (String.IsNullOrEmpty(output.ErrorMessage))
				{
					merkmalId = output.ReturnValue;
				}
				else
				{
					errorMessage = output.ErrorMessage;
					return;
				}
			}
			catch (Exception exc)
			{
				errorMessage = exc.Message;
			}

		}

		/// <summary>
		/// Same lookup as above, but it also returns the found characteristic's Matchcode through
		/// merkmalBez.
		/// </summary>
		public static void DoAnalysenMerkmalDataClassValidation(ref string merkmalId, ref string merkmalBez, ref string errorMessage, ApplicationContext appContext)
		{
			try
			{
				DataClassLogic dcLogic = new DataClassLogic();
				dcLogic.InitByAccessClient(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.AppDesigner.AppDesignerConstants.AppDesignerSuchklassen.RenrozoQsAnalysen.ClsAnalysenMerkmale, null, appContext);

				DataClassExecuteIn input = new DataClassExecuteIn()
				{
					CurrentNumber = 0,
					InputValue1 = merkmalId,
					Usage = FieldUsage.NormalIn
				};
				DataClassExecuteOut output = new DataClassExecuteOut();

				dcLogic.Execute(input, output);

				if (String.IsNullOrEmpty(output.ErrorMessage))
				{
					merkmalId = output.ReturnValue;
					merkmalBez = output.Matchcode;
				}
				else
				{
					errorMessage = output.ErrorMessage;
					return;
				}
			}
			catch (Exception exc)
			{
				errorMessage = exc.Message;
			}
		}

		#endregion
	}
}
