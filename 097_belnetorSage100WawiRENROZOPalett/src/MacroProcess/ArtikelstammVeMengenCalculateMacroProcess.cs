/*
 * Recalculates the quantity, conversion, weight and pallet-layer fields of an article master
 * record for a real-time macro event, and hands the results back in the same parameter collection
 * it received. Execute reads every value from the named parameters into private fields and builds
 * a PalMengenCalculator from the unit data. It then runs the recalculation chosen by the method
 * parameter and writes all fields back through SetParameters. The Recalc methods share state only
 * through these fields and the calculator, so they rely on GetParameters having filled both in the
 * same call. Any failure is logged, marks the event as cancelled and is rethrown.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Linq;
using System.Reflection;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    /// <summary>
    /// Synonym für ein Stammdaten-RTD-Macro-Event 
    /// </summary>
    public partial class ArtikelstammVeMengenCalculateMacroProcess
        : MacroProcessBase
    {
        /// <summary>
        /// Working copies of the record's derived values. GetParameters overwrites every one of
        /// them on each Execute, so the zero initialisers matter only if reading fails partway
        /// through. SetParameters writes all of them back whether or not the chosen method changed
        /// them.
        /// </summary>
        private decimal _mengeBasisJeHandel = decimal.Zero;
        private decimal _mengeVerbrJeHandel = decimal.Zero;
        private decimal _mengeBasisVerbr = decimal.Zero;
        private decimal _mengeBasisJeVE = decimal.Zero;
        private decimal _nettogewicht = decimal.Zero;
        private decimal _bruttogewicht = decimal.Zero;
        private decimal _nettogewichtBasis = decimal.Zero;
        private decimal _bruttogewichtBasis = decimal.Zero;
        private decimal _nettogewichtLager = decimal.Zero;
        private decimal _bruttogewichtLager = decimal.Zero;
        private decimal _nettogewichtVK = decimal.Zero;
        private decimal _bruttogewichtVK = decimal.Zero;
        private decimal _nettogewichtVP = decimal.Zero;
        private decimal _bruttogewichtVP = decimal.Zero;
        private int _anzahlJeLage = 0;
        private int _anzahlLagen = 0;

        /// <summary>
        /// The quantities, unit kinds and unit codes for the trade unit and the consumer unit as
        /// entered on the record. The unit kinds select which conversion factor each Recalc step
        /// uses.
        /// </summary>
        private decimal _inputMengeHandel;
        private ArtikelMengenart _inputMengenartHandel;
        private string _inputMengeneinheitHandel;
        private decimal _inputMengeVerbr;
        private ArtikelMengenart _inputMengenartVerbr;
        private string _inputMengeneinheitVerbr;

        /// <summary>
        /// Rebuilt on every Execute from the unit parameters and the input unit kinds. It supplies
        /// the conversion factors and decimal places that every recalculation reads.
        /// </summary>
        private PalMengenCalculator _calculator;

        protected override string Name
        {
            get
            {
                return "ArtikelstammVeMengenCalculateMacroProcess";
            }
        }

        /// <summary>
        /// Dispatches on the method parameter. A method name that matches no case still reads and
        /// writes back every parameter, leaving the values as they were read. On success the cancel
        /// flags are cleared. On failure they carry the exception message, and the exception is
        /// rethrown to the caller.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // The method name is checked before anything else, so a call without it fails
                // before any field or the calculator is touched.
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._Method; })))
                    throw new ArgumentNullException(Parameter._Method);

                // Must run before the switch, because every branch reads the fields and
                // _calculator that this call fills.
                GetParameters(parameters);

                // The method name is read again here because GetParameters keeps no copy of it.
                string method = parameters.TryGetItem(Parameter._Method).Value;
                switch (method)
                {
                    // The trade unit kind changed. First the current base quantity is expressed in
                    // the new unit, then consumer units per trade unit are derived for the new
                    // pairing. Recalc then rebuilds base quantity, weights, consumer quantity and
                    // layers from those values.
                    case MethodNameMacroEvent.CalculateAfterMengeneinheitHandel:

                        SetMengeartHandelseinheit(_calculator, _inputMengenartHandel);
                        RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit(_calculator);
                        Recalc(_calculator);
                        break;

                    // A new trade quantity only needs the full chain from the conversion factors
                    // onward; the input quantity is already in the fields.
                    case MethodNameMacroEvent.CalculateAfterMengeHandel:

                        Recalc(_calculator);
                        break;

                    // Here too the full chain is enough, because _mengeVerbrJeHandel was read
                    // straight from the parameters and Recalc uses it as given.
                    case MethodNameMacroEvent.CalculateAfterMengeVerbraucherInHandel:

                        Recalc(_calculator);
                        break;

                    // A new consumer unit needs its ratio to the trade unit recomputed before
                    // Recalc uses that ratio to derive the consumer quantity.
                    case MethodNameMacroEvent.CalculateAfterMengeneinheitVerbraucher:

                        RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit(_calculator);
                        Recalc(_calculator);
                        break;

                    // The consumer quantity is the input here. It is first turned back into a
                    // trade quantity so that Recalc can work from the trade side like the other
                    // branches.
                    case MethodNameMacroEvent.CalculateAfterMengeVerbraucher:

                        SetMengeVerbrauchereinheit(_calculator);
                        Recalc(_calculator);
                        break;

                    // Only the layer split is redone. Quantities and weights pass through
                    // unchanged.
                    case MethodNameMacroEvent.CalculatePackschema:

                        RecalcPackschema();
                        break;

                    // Weights are recomputed from the base quantity and factor as read, without
                    // touching any quantity.
                    case MethodNameMacroEvent.CalculateGewichte:

                        RecalcGewichte(_calculator, _mengeBasisJeVE, _mengeBasisJeHandel, _inputMengenartHandel);
                        break;
                }

                // The same collection is updated in place and returned, so the caller sees every
                // recalculated field under its original name.
                parameters = SetParameters(parameters);


                cancel = false;
                cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                // The exception was already logged by the helper that failed. It is logged again
                // here with its full details before the cancel message is set and the exception is
                // rethrown.
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                throw;
            }
        }

        /// <summary>
        /// Nothing is prepared ahead of Execute; all state is read per call in GetParameters.
        /// </summary>
        protected override void Prepare()
        {
        }

        /// <summary>
        /// Order matters: the input fields come first because the calculator is constructed with
        /// _inputMengenartHandel, _inputMengeneinheitVerbr and _inputMengenartVerbr. Each step logs
        /// its own failure, and this method logs it once more with its own name.
        /// </summary>
        private void GetParameters(NamedParameters parameters)
        {
            try
            {
                GetParametersInput(parameters);
                GetParametersGewichte(parameters);
                GetParametersPalMengenCalculator(parameters);
                GetParametersPackschema(parameters);

            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }
        }

        private void GetParametersInput(NamedParameters parameters)
        {
            try
            {
                // Each required name is checked for presence before any value is read. A missing
                // name raises an ArgumentNullException carrying that parameter name, and Execute
                // turns it into the cancel message.
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._InputMengeHandel; })))
                    throw new ArgumentNullException(Parameter._InputMengeHandel);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._InputMengenartHandel; })))
                    throw new ArgumentNullException(Parameter._InputMengenartHandel);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._InputMengeneinheitHandel; })))
                    throw new ArgumentNullException(Parameter._InputMengeneinheitHandel);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._InputMengeVerbr; })))
                    throw new ArgumentNullException(Parameter._InputMengeVerbr);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._InputMengenartVerbr; })))
                    throw new ArgumentNullException(Parameter._InputMengenartVerbr);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._InputMengeneinheitVerbr; })))
                    throw new ArgumentNullException(Parameter._InputMengeneinheitVerbr);


                // Unit kinds arrive as integers and are cast to ArtikelMengenart. A value outside
                // the enum falls through every switch below, leaving the computed values at zero.
                _inputMengeHandel = (decimal)parameters.TryGetItem(Parameter._InputMengeHandel).Value.ToDecimal();
                _inputMengenartHandel = (ArtikelMengenart)parameters.TryGetItem(Parameter._InputMengenartHandel).Value.ToInt32();
                _inputMengeneinheitHandel = ConversionHelper.ToString(parameters.TryGetItem(Parameter._InputMengeneinheitHandel).Value, true);
                _inputMengeVerbr = (decimal)parameters.TryGetItem(Parameter._InputMengeVerbr).Value.ToDecimal();
                _inputMengenartVerbr = (ArtikelMengenart)parameters.TryGetItem(Parameter._InputMengenartVerbr).Value.ToInt32();
                _inputMengeneinheitVerbr = ConversionHelper.ToString(parameters.TryGetItem(Parameter._InputMengeneinheitVerbr).Value, true);
                // The stored conversion ratios and the base quantity are checked only after the
                // input fields were assigned. A missing ratio therefore fails with those six
                // fields already overwritten.
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._MengeVerbrJeHandel; })))
                    throw new ArgumentNullException(Parameter._MengeVerbrJeHandel);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._MengeBasisJeHandel; })))
                    throw new ArgumentNullException(Parameter._MengeBasisJeHandel);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._MengeBasisVerbr; })))
                    throw new ArgumentNullException(Parameter._MengeBasisVerbr);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._MengeBasisJeVE; })))
                    throw new ArgumentNullException(Parameter._MengeBasisJeVE);

                // These four values are what the Recalc methods start from and overwrite: base
                // units per trade unit, consumer units per trade unit, base units per consumer
                // unit and the base quantity.
                _mengeVerbrJeHandel = (decimal)parameters.TryGetItem(Parameter._MengeVerbrJeHandel).Value.ToDecimal();
                _mengeBasisJeHandel = (decimal)parameters.TryGetItem(Parameter._MengeBasisJeHandel).Value.ToDecimal();
                _mengeBasisVerbr = (decimal)parameters.TryGetItem(Parameter._MengeBasisVerbr).Value.ToDecimal();
                _mengeBasisJeVE = (decimal)parameters.TryGetItem(Parameter._MengeBasisJeVE).Value.ToDecimal();

            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }

        }
        private void GetParametersGewichte(NamedParameters parameters)
        {
            try
            {
                // Ten weight values are required: the record's net and gross total, and per-unit
                // net and gross weights for the base, stock, sales and packaging units.
                // RecalcGewichte multiplies one per-unit pair by a quantity to get the totals.
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._Nettogewicht; })))
                    throw new ArgumentNullException(Parameter._Nettogewicht);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._Bruttogewicht; })))
                    throw new ArgumentNullException(Parameter._Bruttogewicht);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._NettogewichtBasis; })))
                    throw new ArgumentNullException(Parameter._NettogewichtBasis);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._BruttogewichtBasis; })))
                    throw new ArgumentNullException(Parameter._BruttogewichtBasis);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._NettogewichtLager; })))
                    throw new ArgumentNullException(Parameter._NettogewichtLager);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._BruttogewichtLager; })))
                    throw new ArgumentNullException(Parameter._BruttogewichtLager);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._NettogewichtVK; })))
                    throw new ArgumentNullException(Parameter._NettogewichtVK);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._BruttogewichtVK; })))
                    throw new ArgumentNullException(Parameter._BruttogewichtVK);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._NettogewichtVP; })))
                    throw new ArgumentNullException(Parameter._NettogewichtVP);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._BruttogewichtVP; })))
                    throw new ArgumentNullException(Parameter._BruttogewichtVP);

                // Only _nettogewicht and _bruttogewicht are ever recalculated. The eight per-unit
                // weights are read and written back unchanged.
                _nettogewicht = (decimal)parameters.TryGetItem(Parameter._Nettogewicht).Value.ToDecimal();
                _bruttogewicht = (decimal)parameters.TryGetItem(Parameter._Bruttogewicht).Value.ToDecimal();
                _nettogewichtBasis = (decimal)parameters.TryGetItem(Parameter._NettogewichtBasis).Value.ToDecimal();
                _bruttogewichtBasis = (decimal)parameters.TryGetItem(Parameter._BruttogewichtBasis).Value.ToDecimal();
                _nettogewichtLager = (decimal)parameters.TryGetItem(Parameter._NettogewichtLager).Value.ToDecimal();
                _bruttogewichtLager = (decimal)parameters.TryGetItem(Parameter._BruttogewichtLager).Value.ToDecimal();
                _nettogewichtVK = (decimal)parameters.TryGetItem(Parameter._NettogewichtVK).Value.ToDecimal();
                _bruttogewichtVK = (decimal)parameters.TryGetItem(Parameter._BruttogewichtVK).Value.ToDecimal();
                _nettogewichtVP = (decimal)parameters.TryGetItem(Parameter._NettogewichtVP).Value.ToDecimal();
                _bruttogewichtVP = (decimal)parameters.TryGetItem(Parameter._BruttogewichtVP).Value.ToDecimal();

            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }

        }
        private void GetParametersPalMengenCalculator(NamedParameters parameters)
        {
            try
            {
                // Every unit definition the calculator needs must be present, including the user
                // field holding the consumer-to-trade conversion.
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.Basismengeneinheit; })))
                    throw new ArgumentNullException(Parameter.Basismengeneinheit);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.DezimalstellenBasis; })))
                    throw new ArgumentNullException(Parameter.DezimalstellenBasis);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.Lagermengeneinheit; })))
                    throw new ArgumentNullException(Parameter.Lagermengeneinheit);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.UmrechnungsFaktorLME; })))
                    throw new ArgumentNullException(Parameter.UmrechnungsFaktorLME);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.DezimalstellenLager; })))
                    throw new ArgumentNullException(Parameter.DezimalstellenLager);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.Verkaufsmengeneinheit; })))
                    throw new ArgumentNullException(Parameter.Verkaufsmengeneinheit);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.UmrechnungsfaktorVK; })))
                    throw new ArgumentNullException(Parameter.UmrechnungsfaktorVK);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.DezimalstellenVK; })))
                    throw new ArgumentNullException(Parameter.DezimalstellenVK);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.VerpackungseinheitVK; })))
                    throw new ArgumentNullException(Parameter.VerpackungseinheitVK);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.UmrechnungsfaktorVPVK; })))
                    throw new ArgumentNullException(Parameter.UmrechnungsfaktorVPVK);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter.ELBELORArtikel_USER_UmrechnungVerbrauchereinheit; })))
                    throw new ArgumentNullException(Parameter.ELBELORArtikel_USER_UmrechnungVerbrauchereinheit);

                // Unit codes go through ConversionHelper.ToString. Factors and decimal places use
                // the Value conversion helpers before being cast to the calculator's types.
                string mengeneinheitBasis = ConversionHelper.ToString(parameters.TryGetItem(Parameter.Basismengeneinheit).Value, true);
                short dezBasis = (short)parameters.TryGetItem(Parameter.DezimalstellenBasis).Value.ToInt16();
                string lagermengeneinheit = ConversionHelper.ToString(parameters.TryGetItem(Parameter.Lagermengeneinheit).Value, true);
                decimal umrFaktorLME = (decimal)parameters.TryGetItem(Parameter.UmrechnungsFaktorLME).Value.ToDecimal();
                short dezimalstellenLager = (short)parameters.TryGetItem(Parameter.DezimalstellenLager).Value.ToInt16();
                string mengeneinheitVK = ConversionHelper.ToString(parameters.TryGetItem(Parameter.Verkaufsmengeneinheit).Value, true);
                decimal umrFaktorVK = (decimal)parameters.TryGetItem(Parameter.UmrechnungsfaktorVK).Value.ToDecimal();
                short dezVK = (short)parameters.TryGetItem(Parameter.DezimalstellenVK).Value.ToInt16();
                string mengeneinheitVP = ConversionHelper.ToString(parameters.TryGetItem(Parameter.VerpackungseinheitVK).Value, true);
                decimal umrFaktorVPVK = (decimal)parameters.TryGetItem(Parameter.UmrechnungsfaktorVPVK).Value.ToDecimal();
                short dezimalstellenVK = (short)parameters.TryGetItem(Parameter.DezimalstellenVK).Value.ToInt16();
                decimal ELBELORArtikel_USER_UmrechnungVerbrauchereinheit = (decimal)parameters.TryGetItem(Parameter.ELBELORArtikel_USER_UmrechnungVerbrauchereinheit).Value.ToDecimal();

                // Consumer decimal places are fixed at 4 here rather than taken from a parameter.
                _calculator = new PalMengenCalculator(
                    mengeneinheitBasis, dezBasis,
                    lagermengeneinheit, umrFaktorLME, dezimalstellenLager,
                    mengeneinheitVK, umrFaktorVK, dezVK,
                    mengeneinheitVP, umrFaktorVPVK, dezimalstellenVK,
                    mengeartHandelseinheit: _inputMengenartHandel, verbraucherMe: _inputMengeneinheitVerbr, mengeartVerbrauchereinheit: ((short)_inputMengenartVerbr),
                    mengeUmrechnungVerbraucher2Handel: ELBELORArtikel_USER_UmrechnungVerbrauchereinheit, mengeVerbraucherNks: (short)4);
            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }

        }

        private void GetParametersPackschema(NamedParameters parameters)
        {
            try
            {
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._AnzahlJeLage; })))
                    throw new ArgumentNullException(Parameter._AnzahlJeLage);
                if (!(parameters.Any<NamedParameter>((p) => { return p.Name == Parameter._AnzahlLagen; })))
                    throw new ArgumentNullException(Parameter._AnzahlLagen);


                _anzahlJeLage = (int)parameters.TryGetItem(Parameter._AnzahlJeLage).Value.ToInt32();
                _anzahlLagen = (int)parameters.TryGetItem(Parameter._AnzahlLagen).Value.ToInt32();

            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Writes each field back under the name it was read from. Unit kinds are stored as int, so
        /// the next call can read them again with ToInt32.
        /// </summary>
        private NamedParameters SetParameters(NamedParameters parameters)
        {
            try
            {
                // Input quantities are written back even by branches that never change them, such
                // as CalculatePackschema.
                parameters.SetParameter(Parameter._InputMengeHandel, _inputMengeHandel);
                parameters.SetParameter(Parameter._InputMengenartHandel, (int)_inputMengenartHandel);
                parameters.SetParameter(Parameter._InputMengeneinheitHandel, _inputMengeneinheitHandel);
                parameters.SetParameter(Parameter._InputMengeVerbr, _inputMengeVerbr);
                parameters.SetParameter(Parameter._InputMengenartVerbr, (int)_inputMengenartVerbr);
                parameters.SetParameter(Parameter._InputMengeneinheitVerbr, _inputMengeneinheitVerbr);


                // The four conversion values reflect whatever the chosen branch recomputed; for
                // CalculateGewichte they are the values read in.
                parameters.SetParameter(Parameter._MengeBasisJeHandel, _mengeBasisJeHandel);
                parameters.SetParameter(Parameter._MengeVerbrJeHandel, _mengeVerbrJeHandel);
                parameters.SetParameter(Parameter._MengeBasisVerbr, _mengeBasisVerbr);
                parameters.SetParameter(Parameter._MengeBasisJeVE, _mengeBasisJeVE);

                parameters.SetParameter(Parameter._Nettogewicht, _nettogewicht);
                parameters.SetParameter(Parameter._Bruttogewicht, _bruttogewicht);
                parameters.SetParameter(Parameter._NettogewichtBasis, _nettogewichtBasis);
                parameters.SetParameter(Parameter._BruttogewichtBasis, _bruttogewichtBasis);
                parameters.SetParameter(Parameter._NettogewichtLager, _nettogewichtLager);
                parameters.SetParameter(Parameter._BruttogewichtLager, _bruttogewichtLager);
                parameters.SetParameter(Parameter._NettogewichtVK, _nettogewichtVK);
                parameters.SetParameter(Parameter._BruttogewichtVK, _bruttogewichtVK);
                parameters.SetParameter(Parameter._NettogewichtVP, _nettogewichtVP);
                parameters.SetParameter(Parameter._BruttogewichtVP, _bruttogewichtVP);

                // Layer counts are always written, and RecalcPackschema is what may have changed
                // them.
                parameters.SetParameter(Parameter._AnzahlJeLage, _anzahlJeLage);
                parameters.SetParameter(Parameter._AnzahlLagen, _anzahlLagen);

                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Expresses the current base quantity _mengeBasisJeVE in the unit kind passed in and
        /// stores it as the trade quantity. Basis only rounds to the base decimal places, and the
        /// other listed kinds ask the calculator. Individuell always ends in an exception, so that
        /// unit kind cannot be chosen through CalculateAfterMengeneinheitHandel. A kind with no
        /// case stores zero.
        /// </summary>
        private void SetMengeartHandelseinheit(PalMengenCalculator calculator, ArtikelMengenart mengenart)
        {
            decimal mengeHandel = decimal.Zero;
            decimal mengeBasis = _mengeBasisJeVE;
            decimal mengeBasisJeHandel = _mengeBasisJeHandel;

            switch (mengenart)
            {
                case ArtikelMengenart.Individuell:
                    mengeHandel = ArtikelMengen.Transform(mengeBasis, mengeBasisJeHandel, false, calculator.MengeBasisNks, (short)0);
                    throw new Exception("Handelseinheit '(Mengeneinheit)' konnte nicht initialisiert werden.");

                case ArtikelMengenart.Basis:
                    mengeHandel = Math.Round(mengeBasis, calculator.MengeBasisNks);
                    break;

                case ArtikelMengenart.Verkauf:
                    mengeHandel = calculator.GetMengeHandel(mengeBasis);
                    break;

                case ArtikelMengenart.Verpackung:
                    mengeHandel = calculator.GetMenge(mengeBasis, ArtikelMengenart.Verpackung, false);
                    break;

                case ArtikelMengenart.Lager:
                    mengeHandel = calculator.GetMenge(mengeBasis, ArtikelMengenart.Lager, false);
                    break;
            }

            // Overwrites the entered trade quantity; Recalc then derives the base quantity back
            // from this value.
            _inputMengeHandel = mengeHandel;
        }

        /// <summary>
        /// Divides the consumer quantity by consumer units per trade unit. For example, 24 consumer
        /// units at 6 per trade unit give a trade quantity of 4. A zero ratio leaves the trade
        /// quantity as it was read, instead of dividing by zero.
        /// </summary>
        private void SetMengeVerbrauchereinheit(PalMengenCalculator calculator)
        {
            if (_mengeVerbrJeHandel != decimal.Zero)
                _inputMengeHandel = _inputMengeVerbr / _mengeVerbrJeHandel;
        }

        /// <summary>
        /// Sets how many base units make one trade unit, chosen by the trade unit kind. Recalc
        /// reaches this first through RecalcMengenUmrechnungen, so a Recalc with an Individuell
        /// trade kind ends in the exception below.
        /// </summary>
        private void RecalcMengeBasiseinheitenJeHandelseinheit(PalMengenCalculator calculator)
        {
            decimal mengeBasisJeHandel = decimal.Zero;

            switch (_inputMengenartHandel)
            {
                case ArtikelMengenart.Individuell:
                    throw new Exception("Handelseinheit '(Umrechnungsfaktor)' konnte nicht initialisiert werden.");

                case ArtikelMengenart.Basis:
                    mengeBasisJeHandel = decimal.One;
                    break;

                case ArtikelMengenart.Verkauf:
                    mengeBasisJeHandel = calculator.MengeVkUmrechnung;
                    break;

                // A zero sales or packaging factor counts as 1 here. For example, a sales factor
                // of 12 with a packaging factor of 0 gives 12 base units per trade unit rather
                // than 0.
                case ArtikelMengenart.Verpackung:
                    decimal umrechnungVK = calculator.MengeVkUmrechnung != decimal.Zero ? calculator.MengeVkUmrechnung : decimal.One;
                    decimal umrechnungVP = calculator.MengeVpUmrechnung != decimal.Zero ? calculator.MengeVpUmrechnung : decimal.One;
                    mengeBasisJeHandel = umrechnungVK * umrechnungVP;
                    break;

                case ArtikelMengenart.Lager:
                    mengeBasisJeHandel = calculator.MengeLagerUmrechnung;
                    break;
            }

            // Must be set before RecalcMengeBasiseinheitenJeVerbrauchereinheit runs, because that
            // method divides this field.
            _mengeBasisJeHandel = mengeBasisJeHandel;
        }

        /// <summary>
        /// Sets base units per consumer unit. For every consumer kind except Individuell it is
        /// base-per-trade divided by consumer-per-trade: 12 base per trade and 6 consumer per trade
        /// give 2. The switch on the trade kind feeds only the Individuell branch, and a zero
        /// consumer ratio yields 0.
        /// </summary>
        private void RecalcMengeBasiseinheitenJeVerbrauchereinheit(PalMengenCalculator calculator)
        {
            decimal mengeBasisJeVerbr = decimal.Zero;

            switch (_inputMengenartHandel)
            {
                case ArtikelMengenart.Basis:
                    mengeBasisJeVerbr = decimal.One;
                    break;

                case ArtikelMengenart.Verkauf:
                    mengeBasisJeVerbr = calculator.MengeVkUmrechnung;
                    break;

                case ArtikelMengenart.Verpackung:
                    decimal umrechnungVK = calculator.MengeVkUmrechnung != decimal.Zero ? calculator.MengeVkUmrechnung : decimal.One;
                    decimal umrechnungVP = calculator.MengeVpUmrechnung != decimal.Zero ? calculator.MengeVpUmrechnung : decimal.One;
                    mengeBasisJeVerbr = umrechnungVK * umrechnungVP;
                    break;

                case ArtikelMengenart.Lager:
                    mengeBasisJeVerbr = calculator.MengeLagerUmrechnung;
                    break;
            }

            // A zero divisor leaves the result at zero rather than throwing.
            if (_inputMengenartVerbr != ArtikelMengenart.Individuell)
            {
                _mengeBasisVerbr = decimal.Zero;
                if (_mengeVerbrJeHandel != decimal.Zero)
                    _mengeBasisVerbr = _mengeBasisJeHandel / _mengeVerbrJeHandel;
            }
            else
            {
                _mengeBasisVerbr = mengeBasisJeVerbr;
            }
        }

        /// <summary>
        /// Derives consumer units per trade unit from both unit kinds by converting each to base
        /// units. For example, a stock trade unit with factor 24 and a sales consumer unit with
        /// factor 4 give 24 / 4 = 6. Unlike RecalcMengeBasiseinheitenJeHandelseinheit, this method
        /// accepts an Individuell trade kind and uses the base quantity _mengeBasisJeVE as that
        /// unit's size.
        /// </summary>
        private void RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit(PalMengenCalculator calculator)
        {
            decimal mengeBasisJeHandel = decimal.Zero;
            decimal mengeBasisJeVerbr = decimal.Zero;

            switch (_inputMengenartHandel)
            {
                case ArtikelMengenart.Individuell:
                    mengeBasisJeHandel = _mengeBasisJeVE;
                    break;

                case ArtikelMengenart.Basis:
                    mengeBasisJeHandel = decimal.One;
                    break;

                case ArtikelMengenart.Verkauf:
                    mengeBasisJeHandel = calculator.MengeVkUmrechnung;
                    break;

                // The factors are multiplied without the zero-to-one substitution used elsewhere,
                // so a zero factor makes the product zero and the division guards below then yield
                // 0.
                case ArtikelMengenart.Verpackung:
                    mengeBasisJeHandel = calculator.MengeVkUmrechnung * calculator.MengeVpUmrechnung;
                    break;

                case ArtikelMengenart.Lager:
                    mengeBasisJeHandel = calculator.MengeLagerUmrechnung;
                    break;
            }

            // No case sets mengeBasisJeVerbr for an Individuell consumer kind, so it stays zero
            // there.
            switch (_inputMengenartVerbr)
            {
                case ArtikelMengenart.Basis:
                    mengeBasisJeVerbr = decimal.One;
                    break;

                case ArtikelMengenart.Verkauf:
                    mengeBasisJeVerbr = calculator.MengeVkUmrechnung;
                    break;

                case ArtikelMengenart.Verpackung:
                    mengeBasisJeVerbr = calculator.MengeVkUmrechnung * calculator.MengeVpUmrechnung;
                    break;

                case ArtikelMengenart.Lager:
                    mengeBasisJeVerbr = calculator.MengeLagerUmrechnung;
                    break;
            }

            decimal mengeVerbrJeHandel = decimal.Zero;
            // For an Individuell consumer kind the ratio is inverted. Because mengeBasisJeVerbr is
            // zero in that case, the result is 0 whenever mengeBasisJeHandel is non-zero.
            if (_inputMengenartVerbr != ArtikelMengenart.Individuell)
            {
                if (mengeBasisJeVerbr != decimal.Zero)
                    mengeVerbrJeHandel = mengeBasisJeHandel / mengeBasisJeVerbr;
            }
            else
            {
                if (mengeBasisJeHandel != decimal.Zero)
                    mengeVerbrJeHandel = mengeBasisJeVerbr / mengeBasisJeHandel;
            }

            _mengeVerbrJeHandel = mengeVerbrJeHandel;
        }

        /// <summary>
        /// The order is required: the consumer step divides the base-per-trade value that the first
        /// call has just stored.
        /// </summary>
        private void RecalcMengenUmrechnungen(PalMengenCalculator calculator)
        {
            RecalcMengeBasiseinheitenJeHandelseinheit(calculator);
            RecalcMengeBasiseinheitenJeVerbrauchereinheit(calculator);
        }

        /// <summary>
        /// Rebuilds the whole quantity chain from the trade quantity. It refreshes the conversion
        /// values, converts the trade quantity to base units, and recomputes the weights. It then
        /// re-derives a rounded trade quantity from the base quantity, followed by
        /// base-per-consumer, the consumer quantity and finally the layer split.
        /// </summary>
        private void Recalc(PalMengenCalculator calculator)
        {
            try
            {
                RecalcMengenUmrechnungen(calculator);

                // Local copies are taken after the conversions were refreshed, so the new factors
                // are used throughout.
                decimal mengeBasisJeHandel = _mengeBasisJeHandel;
                decimal mengeHandel = _inputMengeHandel;
                decimal mengeBasis = decimal.Zero;

                // ArtikelMengen.Transform is called with true for the trade-to-base direction. The
                // same helper is called with false below to convert back.
                switch (_inputMengenartHandel)
                {
                    case ArtikelMengenart.Individuell:
                        mengeBasis = ArtikelMengen.Transform(mengeHandel, mengeBasisJeHandel, true, calculator.MengeBasisNks, (short)0);
                        break;

                    case ArtikelMengenart.Basis:
                        mengeBasis = Math.Round(mengeHandel, calculator.MengeBasisNks);
                        break;

                    case ArtikelMengenart.Verkauf:
                        mengeBasis = ArtikelMengen.Transform(mengeHandel, calculator.MengeVkUmrechnung, true, calculator.MengeBasisNks, (short)0);
                        break;

                    case ArtikelMengenart.Verpackung:
                        mengeBasis = ArtikelMengen.Transform(mengeHandel, calculator.MengeVkUmrechnung * calculator.MengeVpUmrechnung, true, calculator.MengeBasisNks, (short)0);
                        break;

                    case ArtikelMengenart.Lager:
                        mengeBasis = ArtikelMengen.Transform(mengeHandel, calculator.MengeLagerUmrechnung, true, calculator.MengeBasisNks, (short)0);
                        break;
                }

                // Stored before the weights are computed. The weight step uses the same base
                // quantity, and CalculateGewichte reads it from this field on later calls.
                _mengeBasisJeVE = mengeBasis;
                RecalcGewichte(calculator, mengeBasis, mengeBasisJeHandel, _inputMengenartHandel);

                // The trade quantity is re-derived from the rounded base quantity at the trade
                // unit's decimal places. A zero base-per-trade factor sets it to 0.
                decimal neueMengeHandel = decimal.Zero;
                short nks = GetMengeHandelseinheitNks(calculator);
                if (_mengeBasisJeHandel != decimal.Zero)
                    neueMengeHandel = ArtikelMengen.Transform(mengeBasis, mengeBasisJeHandel, false, nks, (short)0);
                _inputMengeHandel = neueMengeHandel;

                // Recomputes base-per-consumer with the plain division. This overwrites the value
                // that RecalcMengeBasiseinheitenJeVerbrauchereinheit set for an Individuell
                // consumer kind.
                _mengeBasisVerbr = decimal.Zero;
                if (_mengeVerbrJeHandel != decimal.Zero)
                    _mengeBasisVerbr = _mengeBasisJeHandel / _mengeVerbrJeHandel;

                nks = GetMengeVerbrauchereinheitNks(calculator);
                // The consumer quantity follows from the new trade quantity. For example, 4 trade
                // units at 6 consumer units each give 24, rounded to the consumer decimal places.
                _inputMengeVerbr = Math.Round(neueMengeHandel * _mengeVerbrJeHandel, nks);

                // The layer split runs last because it reads the trade quantity stored just above.
                RecalcPackschema();
            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Splits the trade quantity into layers on a pallet. A non-zero count per layer takes
        /// precedence and fixes the number of layers. Otherwise a non-zero layer count fixes the
        /// count per layer. Both results round up so that layers times count per layer covers the
        /// quantity.
        /// </summary>
        private void RecalcPackschema()
        {
            try
            {
                int anzahlJeLage = _anzahlJeLage;
                int anzahlLagen = _anzahlLagen;
                decimal menge = _inputMengeHandel;

                if (anzahlJeLage != 0)
                {
                    // Ceiling division. For example, a quantity of 100 at 30 per layer truncates
                    // to 3 with a remainder of 10, giving 4 layers.
                    anzahlLagen = (int)Math.Truncate(menge / anzahlJeLage);
                    if (menge % anzahlJeLage > decimal.Zero)
                        anzahlLagen++;
                }
                else if (anzahlLagen != 0)
                {
                    // With a quantity of 100 on 3 layers, the count truncates to 33. Since 99 <
                    // 100, the loop raises it to 34.
                    anzahlJeLage = (int)Math.Truncate(menge / anzahlLagen);
                    while (anzahlJeLage * anzahlLagen < menge && anzahlLagen > 0)
                        anzahlJeLage++;
                }

                // With a positive quantity neither count may stay at zero or below, so when both
                // inputs were 0 the result is 1 layer of 1. A zero or negative quantity leaves the
                // counts as computed.
                if (menge > decimal.Zero && anzahlJeLage <= 0)
                    anzahlJeLage = 1;
                if (menge > decimal.Zero && anzahlLagen <= 0)
                    anzahlLagen = 1;

                _anzahlJeLage = anzahlJeLage;
                _anzahlLagen = anzahlLagen;
            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Sets total net and gross weight from the per-unit weights of the trade unit kind. The
        /// base quantity is converted into that kind at its decimal places and multiplied by its
        /// per-unit weights. A kind with no case sets both totals to zero.
        /// </summary>
        private void RecalcGewichte(PalMengenCalculator calculator, decimal mengeBasis, decimal mengeBasiseinheitenJeHandelseinheit, ArtikelMengenart mengenart)
        {
            try
            {
                decimal menge = decimal.Zero;
                decimal nettogewicht = decimal.Zero;
                decimal bruttogewicht = decimal.Zero;

                switch (mengenart)
                {
                    case ArtikelMengenart.Individuell:
                        // An individual unit has no weight of its own, so base weights are scaled
                        // by the base quantity.
                        menge = ArtikelMengen.Transform(mengeBasis, mengeBasiseinheitenJeHandelseinheit, false, (short)4, (short)0);
                        nettogewicht = _nettogewichtBasis * mengeBasis;
                        bruttogewicht = _bruttogewichtBasis * mengeBasis;
                        break;

                    case ArtikelMengenart.Basis:
                        menge = mengeBasis;
                        nettogewicht = _nettogewichtBasis * menge;
                        bruttogewicht = _bruttogewichtBasis * menge;
                        break;

                    // For example, in sales units the base quantity is converted with the sales
                    // factor at the sales decimal places, and the result multiplies the sales net
                    // and gross weights.
                    case ArtikelMengenart.Verkauf:
                        menge = ArtikelMengen.Transform(mengeBasis, calculator.MengeVkUmrechnung, false, calculator.MengeVkNks, (short)0);
                        nettogewicht = _nettogewichtVK * menge;
                        bruttogewicht = _bruttogewichtVK * menge;
                        break;

                    // Packaging units measure the base quantity by the product of the sales and
                    // packaging factors.
                    case ArtikelMengenart.Verpackung:
                        menge = ArtikelMengen.Transform(mengeBasis, calculator.MengeVkUmrechnung * calculator.MengeVpUmrechnung, false, calculator.MengeVpNks, (short)0);
                        nettogewicht = _nettogewichtVP * menge;
                        bruttogewicht = _bruttogewichtVP * menge;
                        break;

                    // Stock units use the stock factor and the stock decimal places.
                    case ArtikelMengenart.Lager:
                        menge = ArtikelMengen.Transform(mengeBasis, calculator.MengeLagerUmrechnung, false, calculator.MengeLagerNks, (short)0);
                        nettogewicht = _nettogewichtLager * menge;
                        bruttogewicht = _bruttogewichtLager * menge;
                        break;
                }

                // Only these two totals change; the per-unit weights stay as they were read.
                _nettogewicht = nettogewicht;
                _bruttogewicht = bruttogewicht;
            }
            catch (Exception ex)
            {
                TraceLog.LogError("ERROR: Fehler in " + MethodBase.GetCurrentMethod().Name + " \n Message: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Decimal places for the trade quantity. Basis, Verkauf, Verpackung and Lager all use the
        /// base unit's decimal places, not those of their own unit. Individuell and any other kind
        /// fall back to 4.
        /// </summary>
        private short GetMengeHandelseinheitNks(PalMengenCalculator calculator)
        {
            short standardNks = 4;

            switch (_inputMengenartHandel)
            {
                case ArtikelMengenart.Basis:
                case ArtikelMengenart.Verkauf:
                case ArtikelMengenart.Verpackung:
                case ArtikelMengenart.Lager:
                    return calculator.MengeBasisNks;

                default:
                    return standardNks;
            }
        }

        /// <summary>
        /// The same rule applied to the consumer unit kind: base decimal places for the four listed
        /// kinds, otherwise 4. Recalc uses it to round the consumer quantity.
        /// </summary>
        private short GetMengeVerbrauchereinheitNks(PalMengenCalculator calculator)
        {
            short standardNks = 4;

            switch (_inputMengenartVerbr)
            {
                case ArtikelMengenart.Basis:
                case ArtikelMengenart.Verkauf:
                case ArtikelMengenart.Verpackung:
                case ArtikelMengenart.Lager:
                    return calculator.MengeBasisNks;

                default:
                    return standardNks;
            }
        }
    }
}
