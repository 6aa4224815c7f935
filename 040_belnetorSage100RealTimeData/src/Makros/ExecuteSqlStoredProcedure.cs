/*
 * Runs a stored procedure as a macro step, taking the procedure name, the call mode and the
 * parameter values from the incoming named parameters. Execute reads the _Method value and passes
 * control to one of two paths. The simple path binds input values only, through an ExpandoObject
 * dictionary. The extended path binds input, return and output values through Dapper's
 * DynamicParameters, then copies the return and output values back into the named parameters. Both
 * paths check that the procedure exists, screen input with IsSqlInjection and can run the call in
 * a transaction of their own. Helpers report problems through the shared _cancel and
 * _cancelMessage fields, which Execute fills from and copies back to its ref arguments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using System.Text.RegularExpressions;
using System.Dynamic;
using Dapper;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.RealTimeData.Makros
{
    public class ExecuteSqlStoredProcedure : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
    {
        private static readonly Regex SqlInjectionRegex = new Regex(@"(--\s)|(;+\s*(select|insert|update|delete|drop|alter|truncate|exec|execute|union))|(\b(or|and)\b\s+\d+\s*=\s*\d+)|('(\s*or\s+|\s*and\s+)\d+=\d+)|(/\*.*?\*/)", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);

        /// <summary>
        /// Key of the parameter whose value picks the call mode in Execute.
        /// </summary>
        private string MethodName { get; } = "_Method";
        private string StoredProcedureName { get; } = "_StoredProcedure";
        /// <summary>
        /// Prefix for input parameter keys. The part after the prefix becomes the SQL parameter
        /// name, so "_ParameterKunde" binds as "Kunde".
        /// </summary>
        private string ParameterName { get; } = "_Parameter";
        /// <summary>
        /// Prefixes for return and output keys in the extended path, chosen by ParameterDirection
        /// in GetDynamicParameters and GetNamedParameters.
        /// </summary>
        private string ReturnParameterName { get; } = "_ReturnParameter";
        private string OutputParameterName { get; } = "_OutputParameter";
        private string UseTransactionName { get; } = "_UseTransaction";

        /// <summary>
        /// Cancel state shared by all helpers within one Execute call. IsSqlInjection and the
        /// existence check set it, and the run methods read it to stop before executing.
        /// </summary>
        private bool _cancel = bool.Parse("false");
        private string _cancelMessage = string.Empty;

        protected override string Name => "ExecuteSqlStoredProcedure";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                _cancel = cancel;
                _cancelMessage = cancelMessage;

                // First throws when no _Method parameter is present. The catch below turns that
                // into a cancel with the exception message.
                string method = ConversionHelper.ToString(parameters.First(p => p.KeyValue == MethodName).Value);

                // Any mode other than "Simple" or "Extended" runs nothing and returns the
                // parameters with the incoming cancel state unchanged.
                switch (method)
                {
                    case "Simple":
                        parameters = ExecuteStoredProcedureSimple(parameters);
                        break;
                    case "Extended":
                        parameters = ExecuteStoredProcedureExtended(parameters);
                        break;
                }

                // Copies back whatever the helpers set, so a detected injection or a missing
                // procedure reaches the caller as a cancel rather than an exception.
                cancel = _cancel;
                cancelMessage = _cancelMessage;

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;

                return parameters;
            }
        }

        protected override void Prepare()
        {
            return;
        }

        private NamedParameters ExecuteStoredProcedureSimple(NamedParameters parameters)
        {
            // The procedure name and the _UseTransaction flag are both required. A missing key
            // makes First throw, which surfaces as a cancel in Execute.
            string methodName = ConversionHelper.ToString(parameters.First(p => p.KeyValue == StoredProcedureName).Value);

            bool useTransaction = parameters.First(p => p.KeyValue == UseTransactionName).Value.ToBoolean();

            IDbConnection conn = this.Mandant.MainDevice.RealConnection();
            // The existence check and a call without its own transaction use the device's current
            // transaction.
            IDbTransaction tran = this.Mandant.MainDevice.RealTransaction();
            bool transactionStarted = false;

            try
            {
                // A missing procedure cancels with a logged message instead of throwing, so no
                // database call is made.
                if (!conn.ObjectExists(tran, methodName))
                {
                    _cancel = true;
                    _cancelMessage = "Gespeicherte Prozedur existiert nicht. Ausführung wird abgebrochen.";

                    _cancelMessage.LogError();

                    return parameters;
                }

                if (IsSqlInjection(methodName))
                    return parameters;

                // Only "_Parameter"-prefixed keys become arguments, and the dictionary keys become
                // the parameter names Dapper sends.
                IDictionary<string, object> parameter = GetParameters(parameters);

                // An injection detected in the name sets _cancel without throwing. Checking here
                // stops before any transaction is opened.
                if (_cancel)
                    return parameters;

                if (useTransaction)
                    tran = conn.BeginTransaction();
                // Set only after BeginTransaction succeeds, so the catch and the finally only roll
                // back or commit a transaction this method opened.
                transactionStarted = useTransaction;

                conn.Execute(methodName, (object)parameter, tran, commandType: CommandType.StoredProcedure);

                // Resets the cancel state after a successful call, which also lets the finally
                // block commit.
                _cancel = false;
                _cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                ex.LogException();

                if (transactionStarted)
                    tran.Rollback();
                
                _cancel = true;
                _cancelMessage = ex.Message;

                throw;
            }
            finally
            {
                // Commits only when this method opened the transaction and the call was not
                // cancelled.
                if (transactionStarted && !_cancel)
                    tran.Commit();
            }
        }

        private NamedParameters ExecuteStoredProcedureExtended(NamedParameters parameters)
        {
            string methodName = ConversionHelper.ToString(parameters.First(p => p.KeyValue == StoredProcedureName).Value);

            bool useTransaction = parameters.First(p => p.KeyValue == UseTransactionName).Value.ToBoolean();

            IDbConnection conn = this.Mandant.MainDevice.RealConnection();
            IDbTransaction tran = this.Mandant.MainDevice.RealTransaction();
            bool transactionStarted = false;

            try
            {
                if (!conn.ObjectExists(tran, methodName))
                {
                    _cancel = true;
                    _cancelMessage = "Gespeicherte Prozedur existiert nicht. Ausführung wird abgebrochen.";

                    _cancelMessage.LogError();

                    return parameters;
                }

                if (IsSqlInjection(methodName))
                    return parameters;

                // Builds inputs first, then the return value, then outputs. Each pass adds to the
                // same DynamicParameters and can set _cancel.
                var parameter = new DynamicParameters();
                parameter = GetDynamicParameters(parameter, parameters, ParameterDirection.Input);
                parameter = GetDynamicParameters(parameter, parameters, ParameterDirection.ReturnValue);
                parameter = GetDynamicParameters(parameter, parameters, ParameterDirection.Output);

                if (_cancel)
                    return parameters;

                if (useTransaction)
                    tran = conn.BeginTransaction();
                transactionStarted = useTransaction;

                conn.Execute(methodName, (object)parameter, tran, commandType: CommandType.StoredProcedure);
                // Reads the return and output values back under their original keys, so the caller
                // sees the procedure's results in the same named parameters it sent.
                parameters = GetNamedParameters(parameters, parameter, ParameterDirection.ReturnValue);
                parameters = GetNamedParameters(parameters, parameter, ParameterDirection.Output);

                _cancel = false;
                _cancelMessage = string.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                ex.LogException();

                if (transactionStarted)
                    tran.Rollback();

                _cancel = true;
                _cancelMessage = ex.Message;

                throw;
            }
            finally
            {
                if (transactionStarted && !_cancel)
                    tran.Commit();
            }
        }

        /// <summary>
        /// Adds every named parameter whose key starts with the prefix for the given direction, and
        /// is longer than it, to the Dapper parameter set, with a DbType chosen from the
        /// parameter's DataType. Values that match the injection pattern are skipped, and the
        /// cancel flag is set. Data types not listed in the switch are left out.
        /// </summary>
        private DynamicParameters GetDynamicParameters(DynamicParameters dynParameters, NamedParameters parameters, ParameterDirection direction)
        {
            try
            {
                string parameterName = ParameterName;

                if (direction == ParameterDirection.ReturnValue)
                    parameterName = ReturnParameterName;
                else if(direction == ParameterDirection.Output)
                    parameterName = OutputParameterName;

                parameters.Where(p => p.KeyValue.Length > parameterName.Length && p.KeyValue.StartsWith(parameterName))
                    .ToList().ForEach(par =>
                    {
                        if (IsSqlInjection(par.Value))
                            return;  

                        string name = par.KeyValue.Substring(parameterName.Length);

                        switch (par.DataType)
                        {
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String:
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Password:
                                dynParameters.Add(name, par.Value, DbType.String, direction);
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Date:
                                // A Date keeps only the date part, while DateTime keeps the full
                                // value.
                                dynParameters.Add(name, par.Value.ToDateTime().Date, DbType.Date, direction);
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.DateTime:
                                dynParameters.Add(name, par.Value.ToDateTime(), DbType.DateTime, direction);
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Bool:
                                // The comparison ignores case, so "true" or "True" binds -1 as
                                // Int16, and any other text, including an empty value, binds 0.
                                if (par.Value.ToUpper() == "TRUE")
                                    dynParameters.Add(name, -1, DbType.Int16, direction);
                                else
                                    dynParameters.Add(name, 0, DbType.Int16, direction);
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer:
                                dynParameters.Add(name, par.Value.ToInt32(), DbType.Int32, direction);
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Decimal:
                                dynParameters.Add(name, par.Value.ToDecimal(), DbType.Decimal, direction);
                                break;
                        }
                    }
                );

                return dynParameters;
            }
            catch (Exception ex)
            {
                ex.LogException();

                throw ex;
            }
        }

        /// <summary>
        /// Reads the value of each prefixed parameter from Dapper by "@" plus its name and writes
        /// it back as text under the full key. It must run after the call, and only for names added
        /// in GetDynamicParameters, or the lookup in Dapper fails.
        /// </summary>
        private NamedParameters GetNamedParameters(NamedParameters parameters, DynamicParameters dynParameters, ParameterDirection direction)
        {
            try
            {
                string parameterName = ParameterName;

                if (direction == ParameterDirection.ReturnValue)
                    parameterName = ReturnParameterName;
                else if (direction == ParameterDirection.Output)
                    parameterName = OutputParameterName;

                parameters.Where(p => p.KeyValue.Length > parameterName.Length && p.KeyValue.StartsWith(parameterName))
                    .ToList().ForEach(par =>
                    {
                        if (IsSqlInjection(par.Value))
                            return;

                        string name = par.KeyValue.Substring(parameterName.Length);

                        switch (par.DataType)
                        {
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String:
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Password:
                                parameters.SetParameter(par.KeyValue, ConversionHelper.ToString(dynParameters.Get<string>("@" + name)));
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Date:
                                parameters.SetParameter(par.KeyValue, ConversionHelper.ToString((object)dynParameters.Get<DateTime>("@" + name).Date, false));
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.DateTime:
                                parameters.SetParameter(par.KeyValue, ConversionHelper.ToString((object)dynParameters.Get<DateTime>("@" + name), false));
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Bool:
                                // The reverse of the binding above: any nonzero value, not only
                                // -1, becomes "TRUE", and zero becomes "FALSE".
                                if (Convert.ToInt32(dynParameters.Get<object>("@" + name)) != 0)
                                    parameters.SetParameter(par.KeyValue, "TRUE");
                                else
                                    parameters.SetParameter(par.KeyValue, "FALSE");
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer:
                                parameters.SetParameter(par.KeyValue, ConversionHelper.ToString((object)dynParameters.Get<int>("@" + name)));
                                break;
                            case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Decimal:
                                parameters.SetParameter(par.KeyValue, ConversionHelper.ToString((object)dynParameters.Get<decimal>("@" + name), false));
                                break;
                        }
                    }
                );

                return parameters;
            }
            catch (Exception ex)
            {
                ex.LogException();

                throw ex;
            }
        }

        /// <summary>
        /// Builds the simple path's arguments as an ExpandoObject viewed as a dictionary. A
        /// repeated name overwrites the earlier value, and Date and DateTime both pass the full
        /// DateTime.
        /// </summary>
        private IDictionary<string, object> GetParameters(NamedParameters parameters)
        {
            string parameterName = ParameterName;

            dynamic parameter = new ExpandoObject();

            IDictionary<string, object> param = parameter;

            parameters.Where(p => p.KeyValue.Length > parameterName.Length && p.KeyValue.StartsWith(parameterName))
                .ToList().ForEach(par =>
                {
                    string name = par.KeyValue.Substring(parameterName.Length);

                    switch (par.DataType)
                    {
                        case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String:
                        case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Password:
                            param[name] = ConversionHelper.ToString(par.Value);
                            break;
                        case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Date:
                        case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.DateTime:
                            param[name] = par.Value.ToDateTime();
                            break;
                        case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Bool:
                            // Same mapping as the extended path, but the value is stored as a
                            // plain int rather than a typed Int16.
                            if (par.Value.ToUpper() == "TRUE")
                                param[name] = -1;
                            else
                                param[name] = 0;
                            break;
                        case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Integer:
                            param[name] = par.Value.ToInt32();
                            break;
                        case Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.Decimal:
                            param[name] = par.Value.ToDecimal();
                            break;
                    }
                }
            );

            return param;
        }

        /// <summary>
        /// Returns false for null, empty or whitespace input. On a match it sets the shared cancel
        /// flag and a message containing the input, logs a fixed message without the input, and
        /// returns true.
        /// </summary>
        public bool IsSqlInjection(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
                return false;

            if (SqlInjectionRegex.IsMatch(input))
            {
                _cancel = true;
                _cancelMessage = $"Achtung. SQL-Injection erkannt. Ausführung wird abgebrochen. Eingabe: {input}";

                "Achtung. SQL-Injection erkannt. Ausführung wird abgebrochen.".LogError();

                return true;
            }

            return false;
        }
    }
}
