/*
 * Handles macro calls that prepare history data, choosing a handler by the "_Method" parameter and
 * answering through the same parameter collection it receives. Each handler reads its inputs from
 * underscore-prefixed items, builds a HistorieManager for the inherited Mandant, the given
 * connection id and history mode, validates, and prepares the data only if validation passes.
 * Failures never escape: they become cancel set to true, with cancelMessage holding the manager's
 * error summary or the exception message. Results are written back into the input items
 * afterwards.
 */
using System;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.RealTimeData.MacroProcess
{
    public class MacroProcessHistorieDataPrepare : MacroProcessBase
    {

        protected override string Name{get{return "MacroProcessHistorieDataPrepare";}}


         /// <summary>
         /// Any "_Method" other than the two known ones falls through the switch, and the
         /// parameters come back unchanged with cancel false.
         /// </summary>
         protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
         {
             try
             {
                 // Both out values are reset first, so the handlers only need to set them when
                 // something fails.
                 cancel = false;
                 cancelMessage = String.Empty;

                 String method = ConversionHelper.ToString(parameters.TryGetItem("_Method").Value);

                 switch (method)
                 {
                     case "InitData" : parameters = HandleInitData(parameters, ref cancel, ref cancelMessage); break;
                     case "InitDataArtikelstamm": parameters = HandleInitDataArtikelstamm(parameters, ref cancel, ref cancelMessage); break;
                 }

                 return parameters;
             }
             catch ( Exception ex)
             {
                 cancel = true;
                 cancelMessage = ex.Message;
                 return parameters;
             }

         }

         protected override void Prepare()
         {
         }

         /// <summary>
         /// Reads the article number from "_Kto" and validates against the "_Belegkennzeichen"
         /// value before preparing that article's history.
         /// </summary>
         private NamedParameters HandleInitData( NamedParameters parameters, ref bool cancel, ref String cancelMessage )
         {
             try
             {
                 belnetor.Artikelschnellerfassung.abaEnum.HistorieModus historieModus = (belnetor.Artikelschnellerfassung.abaEnum.HistorieModus)ConversionHelper.ToInt32(parameters.TryGetItem("_HistorieModus").Value);
                 string artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Kto").Value);
                 int connId = ConversionHelper.ToInt32(parameters.TryGetItem("_ConnID").Value);
                 int anzahl = ConversionHelper.ToInt32(parameters.TryGetItem("_Anzahl").Value);
                 string belegkennzeichen  = ConversionHelper.ToString(parameters.TryGetItem("_Belegkennzeichen").Value);

                 belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic.HistorieManager historieManager = new belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic.HistorieManager(Mandant, connId, historieModus );

                 // A failed Validate sets cancel without a message; a message appears only if the
                 // manager also recorded errors.
                 if (historieManager.Validate(belegkennzeichen))
                     historieManager.Prepare(artikelnummer);
                 else
                     cancel = true;

                 // The error list is checked after either branch, so errors from Validate and from
                 // Prepare are reported the same way.
                 if (historieManager.Errors.Count > 0)
                 {
                     cancel = true;
                     cancelMessage = historieManager.Errors.GetDescriptionSummary();
                 }
                 
                 // These write-backs run even when cancel is set, so the caller always gets the
                 // manager's ConnId and position count as strings in "_ConnID" and "_Anzahl".
                 parameters.TryGetItem("_ConnID").Value = historieManager.ConnId.ToString();
                 parameters.TryGetItem("_Anzahl").Value = historieManager.HistoriePositionen.Count.ToString();
                 return parameters;

             }
             catch (Exception ex)
             {
                 cancel = true;
                 cancelMessage = ex.Message;
                 return parameters;
             }
         }


         /// <summary>
         /// Works like HandleInitData, but the article comes from "_Artikelnummer" plus
         /// "_AuspraegungID", Validate takes no document flag, and only "_ConnID" is written back.
         /// </summary>
         private NamedParameters HandleInitDataArtikelstamm(NamedParameters parameters, ref  bool cancel, ref  String cancelMessage )
         {
             try
             {
                 belnetor.Artikelschnellerfassung.abaEnum.HistorieModus historieModus = (belnetor.Artikelschnellerfassung.abaEnum.HistorieModus)ConversionHelper.ToInt32(parameters.TryGetItem("_HistorieModus").Value);
                 string artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
                 int auspraegungsId = ConversionHelper.ToInt32(parameters.TryGetItem("_AuspraegungID").Value);
                 int connId = ConversionHelper.ToInt32(parameters.TryGetItem("_ConnID").Value);
                 

                 belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic.HistorieManager historieManager = new belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic.HistorieManager(Mandant, connId, historieModus );

                 if (historieManager.Validate())
                     historieManager.Prepare( artikelnummer,  auspraegungsId );
                 else
                     cancel = true;

                  if (historieManager.Errors.Count > 0)
                  {
                      cancel = true;
                      cancelMessage = historieManager.Errors.GetDescriptionSummary();

                  }

                  // "_Anzahl" is left as it came in, because this handler writes back no position
                  // count.
                  parameters.TryGetItem("_ConnID").Value = historieManager.ConnId.ToString();
                 
                 return parameters;

             }
             catch ( Exception ex)
             {
                 cancel = true;
                 cancelMessage = ex.Message;
                 return parameters;
             }
         }

    }
}
