// Stand-in for the Renlarex host: the RealTimeData (AppDesigner) plug-in bases the host calls — macros
// (MacroProcessBase), application library calls (AppLibraryExecuteBase), client library calls
// (ClientLibraryExecuteBase) — and their named parameters. The host runner (stubs/RenlarexHost) starts them.
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.Shared.RealTimeData.Common.Enumerations
{
    /// <summary>The value type of a named parameter (each name the code uses is its own type).</summary>
    public enum DataTypeSimple
    {
        String = 0,
        Text,
        STRING,
        varChar,
        LocaleNeutralString,
        Password,
        DoParameter_TypeCharacter,
        Integer,
        Int,
        Int16,
        tInt16,
        Int32,
        varInt,
        DoParameter_TypeInt,
        Long,
        Decimal,
        DECIMAL,
        Double,
        DoubleString,
        Number,
        Boolean,
        Bool,
        tBoolean,
        DateTime,
        Date,
        Dependency
    }
}

namespace Renlarex.Shared.RealTimeData.Common
{
    using Renlarex.Shared.RealTimeData.Common.Enumerations;

    /// <summary>A named parameter: a container keyed by its name (the macros read the parameters as a container set).</summary>
    public class NamedParameter : Renlarex.Core.Data.DataContainer
    {
        public NamedParameter() { }

        public NamedParameter(string name, object value) : this(name, value, DataTypeSimple.String) { }

        public NamedParameter(string name, object value, DataTypeSimple dataType)
        {
            Name = name;
            Value = ToText(value);
            DataType = dataType;
        }

        /// <summary>The host passes every parameter value as text (numbers invariant, dates ISO).</summary>
        internal static string ToText(object value) =>
            value == null || value is DBNull ? null
            : value is DateTime d ? d.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);

        /// <summary>The parameter's name: the container's key, as the AppDesigner keys it.</summary>
        public string Name { get => KeyValue; set => KeyValue = value; }
        public string Value { get; set; }
        public DataTypeSimple DataType { get; set; }
        /// <summary>The values of a list parameter (e.g. the selected rows' ids), one parameter each; a parameter given with
        /// a value only is a list of that one value (077's capture screen reads its record key so). Not written to JSON
        /// (055's print documents): that one-value list would hold itself again without end.</summary>
        [System.Runtime.Serialization.IgnoreDataMember]
        public NamedParameters ValueList
        {
            get => _valueList.Count > 0 || Value == null ? _valueList : new NamedParameters { new NamedParameter(Name, Value) };
            set => _valueList = value ?? new NamedParameters();
        }
        private NamedParameters _valueList = new NamedParameters();
        public int GetInt32() => Renlarex.Core.Tools.ConversionHelper.ToInt32(Value);

        public override string ToString() => Name + "=" + Value;
    }

    public class NamedParameters : Renlarex.Core.Data.DataContainerSet<NamedParameter>
    {
        public bool Remove(string name) => RemoveAll(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)) > 0;
        public new void Add(NamedParameter parameter) => base.Add(parameter);
        public NamedParameter FromName(string name) => TryGetItem(name);
        // the form of the batch analyses (089): the parameter of that name, an error when there is none
        public NamedParameter GetItemEx(string name) => TryGetItem(name) ?? throw new System.ArgumentException("Parameter '" + name + "' nicht vorhanden.");

        /// <summary>A data container handed back to the AppDesigner (083's proposals): one parameter named by the container's
        /// type, its own properties as text (Name=Value;…).</summary>
        public void Add(Renlarex.Core.Data.DataContainer container) =>
            Add(new NamedParameter(container.GetType().Name, string.Join(";", container.GetType().GetProperties(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.DeclaredOnly)
                .Select(p => p.Name + "=" + NamedParameter.ToText(p.GetValue(container))))));

        public void SetParameter(string name, object value)
        {
            var p = TryGetItem(name);
            if (p == null) Add(new NamedParameter(name, value));
            else p.Value = NamedParameter.ToText(value);
        }

        /// <summary>Sets each given parameter: the value of one of the same name is replaced, a new one is added.</summary>
        public void Upsert(IEnumerable<NamedParameter> parameters)
        {
            foreach (var n in parameters)
            {
                var p = TryGetItem(n.Name);
                if (p == null) Add(new NamedParameter { Name = n.Name, Value = n.Value, DataType = n.DataType });
                else { p.Value = n.Value; p.DataType = n.DataType; }
            }
        }
    }

    /// <summary>What the host knows of the call: user, application date and year.</summary>
    public class RealTimeDataContext : Renlarex.Shared.RealTimeData.Common.ApplicationContext
    {
        public RealTimeDataContext(Mandant mandant)
        {
            Mandant = mandant;
            // the signed-in user's ticket; the stand-in's token is the user's name
            Ticket = new Renlarex.Core.Security.TokenAuthenticationTicket(mandant?.Benutzer?.Name, mandant?.Benutzer?.Name);
            CurrentUser = mandant?.Benutzer?.Name;
            ApplicationDate = DateTime.Today;
            ApplicationYear = (short)DateTime.Today.Year;
        }

        public string CurrentUser { get; set; }
        public DateTime ApplicationDate { get; set; }
        public short ApplicationYear { get; set; }
    }
}

namespace Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess
{
    public abstract class MacroProcessBase
    {
        protected Mandant Mandant { get; private set; }
        protected RealTimeDataContext Context { get; private set; }
        protected virtual string Name => GetType().Name;

        protected virtual void Prepare() { }

        /// <summary>A macro that overrides only Prepare (087's PrepareChargenBericht) runs this: the parameters come back as given.</summary>
        protected virtual NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage) { return parameters; }

        /// <summary>The host's start of the macro: Prepare, then Execute with the parameters.</summary>
        public NamedParameters Run(Mandant mandant, NamedParameters parameters, out bool cancel, out string cancelMessage)
        {
            Mandant = mandant;
            Context = new RealTimeDataContext(mandant);
            Renlarex.ApplicationServer.OfficeLine.ServiceContext.Current.ApplicationContext = Context;
            cancel = false;
            cancelMessage = null;
            Prepare();
            return Execute(parameters ?? new NamedParameters(), ref cancel, ref cancelMessage);
        }

        public string MacroName => Name;
    }
}

namespace Renlarex.OfficeLine.Engine
{
    public abstract class AppLibraryExecuteBase
    {
        protected Mandant Mandant { get; private set; }
        protected string FunctionName { get; private set; }
        protected Dictionary<string, object> MacroTempVars { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        /// <summary>The call's own parameters as the AppDesigner passes them ("ID:=86;…", read with Expression.GetParameter).</summary>
        public string CustomParam { get; set; }

        /// <summary>The screen's data the call works on (its child sets by name).</summary>
        protected Renlarex.Core.Data.DataContainer Data { get; private set; } = new Renlarex.Core.Data.DataContainer();

        protected abstract string Execute();

        /// <summary>The host's start of the call: the function name selects what the library does.</summary>
        public string Run(Mandant mandant, string functionName)
        {
            Mandant = mandant;
            FunctionName = functionName;
            return Execute();
        }

        /// <summary>The host's start of the call on the screen's data.</summary>
        public string Run(Mandant mandant, string functionName, Renlarex.Core.Data.DataContainer data)
        {
            Data = data ?? new Renlarex.Core.Data.DataContainer();
            return Run(mandant, functionName);
        }
    }
}

namespace Renlarex.OfficeLine.Shared.ClientActions
{
    public abstract class ClientLibraryExecuteBase
    {
        protected Mandant Mandant { get; private set; }
        protected MandantBase MandantBase => Mandant;
        protected string FunctionName { get; private set; }
        /// <summary>The data of the calling form (filled by the host before the call).</summary>
        public Renlarex.Core.Data.DataContainer Data { get; set; } = new Renlarex.Core.Data.DataContainer();
        protected ApplicationContext AppContext { get; private set; }
        protected IClientActions ClientActions { get; } = null;
        /// <summary>The macro variables the client call hands back to the calling macro.</summary>
        protected Dictionary<string, object> MacroTempVars { get; } = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        protected abstract string Execute();

        public string Run(Mandant mandant, string functionName)
        {
            Mandant = mandant;
            FunctionName = functionName;
            AppContext = new Renlarex.Shared.RealTimeData.Common.RealTimeDataContext(mandant);
            return Execute();
        }

        /// <summary>The host's start of the call on the screen's data.</summary>
        public string Run(Mandant mandant, string functionName, Renlarex.Core.Data.DataContainer data)
        {
            Data = data ?? new Renlarex.Core.Data.DataContainer();
            return Run(mandant, functionName);
        }
    }
}
