// Stand-in for the Renlarex host: application engine, session, company (Mandant), user,
// company properties and user-defined fields (Renlarex.OfficeLine.Engine). A session's database is a SQLite
// file (see HostDatabase); opening a company fires the GARRITIX event vl_AfterOpenMandant.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Engine
{
    public enum ApplicationToken
    {
        AddOn = 0,
        Abf = 1,
        Pelriro = 2
    }

    /// <summary>Maps a database name to its SQLite file.</summary>
    public static class HostDatabase
    {
        /// <summary>A path to an existing file or one ending in .db is taken as it is; any other name is
        /// &lt;name&gt;.db in the folder RENLAREX_DATA (default: the working directory).</summary>
        public static string Resolve(string database)
        {
            if (string.IsNullOrWhiteSpace(database)) throw new ArgumentException("No database given.");
            if (File.Exists(database) || database.EndsWith(".db", StringComparison.OrdinalIgnoreCase)) return Path.GetFullPath(database);
            var dir = Environment.GetEnvironmentVariable("RENLAREX_DATA") ?? Environment.CurrentDirectory;
            return Path.Combine(dir, database + ".db");
        }
    }

    public static class ApplicationEngine
    {
        public static string ApplicationTitle { get; set; } = "Renlarex Office Line";

        public static Session CreateSession(string database, ApplicationToken token, object options, NamePasswordCredential credential)
            => new Session(HostDatabase.Resolve(database), token, credential);
    }

    public class Session : IDisposable
    {
        public Session(string databaseFile, ApplicationToken token, NamePasswordCredential credential)
        {
            if (!File.Exists(databaseFile)) throw new FileNotFoundException("Database not found: " + databaseFile, databaseFile);
            DatabaseFile = databaseFile;
            Token = token;
            Credential = credential ?? new NamePasswordCredential(Environment.UserName, null);
        }

        public string DatabaseFile { get; }
        public ApplicationToken Token { get; }
        public NamePasswordCredential Credential { get; }
        public bool IsDisposed { get; private set; }

        /// <summary>Opens company <paramref name="id"/>: the user must exist in USysSecurityUser and the
        /// company in ELBELORMandanten.</summary>
        public Mandant CreateMandant(short id)
        {
            var device = new GenericDevice(DatabaseFile, Credential.Name);
            try
            {
                if (device.Lookup.RowCount("*", "USysSecurityUser", "UserName = '" + Credential.Name.Replace("'", "''") + "'") == 0)
                    throw new UnauthorizedAccessException("Login failed for user '" + Credential.Name + "'.");
                if (device.Lookup.RowCount("*", "ELBELORMandanten", "Mandant = " + id.ToString(CultureInfo.InvariantCulture)) == 0)
                    throw new InvalidOperationException("Mandant " + id + " is not defined in " + DatabaseFile + ".");
            }
            catch
            {
                device.Dispose();
                throw;
            }
            var man = new Mandant(this, id, device);
            Renlarex.ApplicationServer.OfficeLine.ServiceContext.Current = new Renlarex.ApplicationServer.OfficeLine.ServiceContext(man);
            GarritixDefinitionManager.Fire(new GARRITIXContextAfterOpenMandant(man));
            return man;
        }

        public void Dispose() => IsDisposed = true;
    }

    public class MandantBase : IDisposable
    {
        protected MandantBase(short id, GenericDevice device, string userName)
        {
            Id = id;
            MainDevice = device;
            MultiUserServiceMain = new MultiUserServiceMain(device.DatabaseFile, GenericDevice.GetTan(device.GenericConnection.Connection, null, "USysConnectionId", 0), userName);
        }

        public short Id { get; }
        public GenericDevice MainDevice { get; }
        /// <summary>The device as 124 names it (the main device).</summary>
        public GenericDevice PrimaryDevice => MainDevice;
        public GenericDevice GlobalDevice => MainDevice;
        public MultiUserServiceMain MultiUserServiceMain { get; }
        /// <summary>The ERP's module licences of the company (none here: no option is licensed).</summary>
        public MandantLicense License { get; } = new MandantLicense();
        /// <summary>The name of the company database (its catalog; for the SQLite file of the stand-in "main").</summary>
        public string ConnectionName() => MainDevice.ConnectionAdoNet.RealConnection.Database;
        public bool IsDisposed { get; private set; }

        public virtual void Dispose()
        {
            if (IsDisposed) return;
            IsDisposed = true;
            MainDevice.Dispose();
        }
    }

    /// <remarks>An open company session: serializers (JSON of objects that hold it) write none of its members.</remarks>
    [System.Runtime.Serialization.DataContract]
    public class Mandant : MandantBase
    {
        public Mandant(Session session, short id, GenericDevice device) : base(id, device, session.Credential.Name)
        {
            ParentSession = session;
            Credential = new SecureCredential(session.Credential);
            Benutzer = new Benutzer(this, session.Credential.Name);
            PropertyManager = new PropertyManager(this);
        }

        public Session ParentSession { get; }
        public SecureCredential Credential { get; }
        public Benutzer Benutzer { get; }
        public ParameterBag ParameterBag { get; set; } = new ParameterBag();
        public PropertyManager PropertyManager { get; }

        /// <summary>The standard journal (Buchungskreis) of the company's accounting: company property 59021, default 1.</summary>
        public short GetStandardJournal(bool fibu, bool kostenrechnung)
        {
            var v = PropertyManager.GetValue(59021);
            return v == null ? (short)1 : Renlarex.Core.Tools.ConversionHelper.ToInt16(v);
        }
        public PeriodenManager PeriodenManager => _periodenManager ?? (_periodenManager = new PeriodenManager(this));
        public WaehrungsManager WaehrungsManager => _waehrungsManager ?? (_waehrungsManager = new WaehrungsManager(this));
        public UmsatzsteuerManager UmsatzsteuerManager => new UmsatzsteuerManager(this);
        /// <summary>The host's task engine: a new task of the class <paramref name="typeName"/> (found in the loaded assemblies;
        /// the host's own tasks stand in this assembly, whatever <paramref name="assemblyName"/> names), given this company.</summary>
        public Renlarex.OfficeLine.Shared.ITask CreateTask(string typeName, string assemblyName)
        {
            var type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(typeName, false)).FirstOrDefault(t => t != null)
                       ?? throw new ArgumentException("Aufgabe " + typeName + " (" + assemblyName + ") nicht gefunden.");
            var task = (TaskBase)Activator.CreateInstance(type);
            task.Mandant = this;
            return task;
        }
        public KontenManager KontenManager => new KontenManager(this);
        public FestkontenManager FestkontenManager => new FestkontenManager(this);
        private PeriodenManager _periodenManager;
        private WaehrungsManager _waehrungsManager;

        /// <summary>Fires a GARRITIX list for this company: the context gets the list id and the company, then every
        /// registered handler runs; false when one refuses.</summary>
        public bool ExecuteGARRITIX(GarritixDefinitionManager.GarritixListId listId, GarritixContextEngine context)
        {
            context.ListId = listId;
            context.Mandant = this;
            return GarritixDefinitionManager.Fire(context);
        }

        /// <summary>Fires an add-on's own GARRITIX list, known by its name only, to every registered handler.</summary>
        public bool ExecuteGARRITIX(string listName, GarritixContextEngine context)
        {
            context.CustomListname = listName;
            context.Mandant = this;
            return GarritixDefinitionManager.Fire(context);
        }

        /// <summary>Host module licences (tokens such as "LagerErweitert"): the stand-in host is licensed for its base
        /// modules only, so no token is active.</summary>
        public bool IsLicenseTokenActive(string token) => false;
        /// <summary>The company's country (company property 59021; 1 = Germany, 4 = Austria); without a row, 1.</summary>
        public int CountryId => ConversionHelper.ToInt32(PropertyManager.GetValue(59021) ?? 1);
        public WawiMethods WawiMethods => new WawiMethods(this);
        public UserDefinedFieldManager UserDefinedFieldManager => new UserDefinedFieldManager(this);
        public ApplicationStateInfo ApplicationStateInfo { get; } = new ApplicationStateInfo();
        /// <summary>The company's data set as the host names it: "database;company" (database = the SQLite file's name without extension).</summary>
        public string DatasetName => Path.GetFileNameWithoutExtension(ParentSession.DatabaseFile) + ";" + Id;
        public TranslationService TranslationService { get; } = new TranslationService();
        public AdressManager AdressManager => new AdressManager(this);

        /// <summary>Runs the GARRITIX list <paramref name="listId"/> with the context: false as soon as a handler refuses.</summary>
        public bool ExecuteGARRITIX2(GarritixDefinitionManager.GarritixListId listId, IGarritixContext context) => GarritixDefinitionManager.Fire(context);
        /// <summary>An add-on's own list by name (087's batch container proxy), as ExecuteGARRITIX(string, …).</summary>
        public bool ExecuteGARRITIX2(string listName, GarritixContextEngine context) => ExecuteGARRITIX(listName, context);
        private MandantSecurity _security;
        public MandantSecurity Security => _security ?? (_security = new MandantSecurity(MainDevice));
    }

    public class Benutzer
    {
        private readonly Dictionary<string, object> _preferences = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public Benutzer(Mandant mandant, string name)
        {
            Mandant = mandant;
            Name = name;
        }

        public Mandant Mandant { get; }
        public string Name { get; }
        public object GetPreference(string key, object defaultValue = null) => _preferences.TryGetValue(key, out var v) ? v : defaultValue;
        public void SetPreference(string key, object value) => _preferences[key] = value;

        /// <summary>A stored preference of the user (USysUserPreferences: application, section, form, name); defaultValue when none.</summary>
        public string GetPreference(string application, string section, string form, string name, string defaultValue = null)
        {
            var v = Mandant.MainDevice.Lookup.GetValue("Wert", "USysUserPreferences", PreferenceWhere(application, section, form, name));
            return v == null || v is DBNull ? defaultValue : Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        public void SetPreference(string application, string section, string form, string name, string value)
        {
            var conn = Mandant.MainDevice.GenericConnection;
            conn.ExecuteNonQuery("DELETE FROM USysUserPreferences WHERE " + PreferenceWhere(application, section, form, name));
            conn.ExecuteNonQuery("INSERT INTO USysUserPreferences (UserName, Application, Section, Form, Name, Wert) VALUES ("
                                 + string.Join(", ", new[] { Name, application, section, form ?? string.Empty, name, value }.Select(Sql)) + ")");
        }

        private static string Sql(string s) => s == null ? "NULL" : "'" + s.Replace("'", "''") + "'";

        private string PreferenceWhere(string application, string section, string form, string name) =>
            "UserName = " + Sql(Name) + " AND Application = " + Sql(application) + " AND Section = " + Sql(section) + " AND Form = " + Sql(form ?? string.Empty) + " AND Name = " + Sql(name);
    }

    public class GarritixContextEngine : IGarritixContext
    {
        /// <summary>A context whose list id and company are set when it is fired (Mandant.ExecuteGARRITIX).</summary>
        protected GarritixContextEngine() { }

        public GarritixContextEngine(Mandant mandant, GarritixDefinitionManager.GarritixListId listId)
        {
            Mandant = mandant;
            ListId = listId;
        }

        public Mandant Mandant { get; internal set; }
        public GarritixDefinitionManager.GarritixListId ListId { get; internal set; }
        public string Listname => CustomListname ?? ListId.ToString();
        /// <summary>The name of an add-on's own list (Mandant.ExecuteGARRITIX(string, …)).</summary>
        internal string CustomListname { get; set; }
        public bool Cancel { get; set; }
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
        public ParameterBag Bag { get; set; } = new ParameterBag();
        public ParameterBag ParameterBag => Bag;
    }

    public class GARRITIXContextAfterOpenMandant : GarritixContextEngine
    {
        public GARRITIXContextAfterOpenMandant(Mandant mandant) : base(mandant, GarritixDefinitionManager.GarritixListId.vl_AfterOpenMandant) { }
        // the company-opened event under the number 074 switches on (AfterOpenMandant, 393)
        public GARRITIXContextAfterOpenMandant(Mandant mandant, GarritixDefinitionManager.GarritixListId listId) : base(mandant, listId) { }
    }

    public class UserDefinedField
    {
        public UserDefinedField(string name, string caption, int size, bool readOnly, object type, bool nullable, string defaultValue)
        {
            Name = name;
            Caption = caption;
            Size = size;
            Readonly = readOnly;
            FieldType = type;
            Nullable = nullable;
            DefaultValue = defaultValue;
        }

        public string Name { get; }
        public string Caption { get; }
        public int Size { get; }
        public bool Readonly { get; }
        public object FieldType { get; }
        /// <summary>The field's type as the host enum (FieldType holds it, or its number).</summary>
        public UserDefinedFieldType Typ => FieldType is UserDefinedFieldType t ? t : (UserDefinedFieldType)Convert.ToInt32(FieldType ?? 0, CultureInfo.InvariantCulture);
        public bool Nullable { get; }
        /// <summary>The name 140 reads Nullable under.</summary>
        public bool IsNullable => Nullable;
        public string DefaultValue { get; }
        public object Value { get; set; }
        /// <summary>A copy of the field with its value (151 adds it to another collection).</summary>
        public UserDefinedField Clone() => new UserDefinedField(Name, Caption, Size, Readonly, FieldType, Nullable, DefaultValue) { Value = Value };
    }

    public class UserDefinedFieldCollection : List<UserDefinedField>
    {
        public UserDefinedField this[string name] => Find(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));

        public bool Contains(string name) => this[name] != null;

        /// <summary>The same fields keyed by name (a missing name throws, as the host's keyed collection).</summary>
        public static explicit operator System.Collections.ObjectModel.KeyedCollection<string, UserDefinedField>(UserDefinedFieldCollection c)
        {
            var k = new KeyedFields();
            foreach (var f in c) k.Add(f);
            return k;
        }

        private class KeyedFields : System.Collections.ObjectModel.KeyedCollection<string, UserDefinedField>
        {
            public KeyedFields() : base(StringComparer.OrdinalIgnoreCase) { }
            protected override string GetKeyForItem(UserDefinedField item) => item.Name;
        }

        /// <summary>Takes the values of the fields of <paramref name="source"/> (fields missing here are added).</summary>
        public void Overwrite(UserDefinedFieldCollection source, string[] ignore, bool onlyExisting)
        {
            foreach (var f in source)
            {
                var own = this[f.Name];
                if (own == null && !onlyExisting) Add(own = new UserDefinedField(f.Name, f.Caption, f.Size, f.Readonly, f.FieldType, f.Nullable, f.DefaultValue));
                if (own != null) own.Value = f.Value;
            }
        }
    }
}
