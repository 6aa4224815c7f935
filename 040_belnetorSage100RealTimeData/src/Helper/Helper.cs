using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;
using NLog;
using ILogger = Renlarex.Core.Logging.ILogger;
using System.Diagnostics;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using Renlarex.Core.Data;
using Renlarex.Core.Data.Query;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Repositories;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.ClientActions;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Wawi.Tools.Services;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.SData.Syndication;
using Renlarex.Shared.ServiceModel;
using Conversion = Renlarex.Core.Tools.ConversionHelper;
using Renlarex.OfficeLine.Data.Devices;
using Renlarex.OfficeLine.Wawi.Tools.Reservierung;
// ReSharper disable RedundantUsingDirective

namespace belnetor.Sage100.RealTimeData.Helper
{
	/// <summary>
	/// Klasse zur Prüfung von Berechtigungen
	/// </summary>
	public class Berechtigungen : ValidationBase
	{
		/// <summary>
		///     Erstellt eine Instanz der Klasse Berechtigungen
		/// </summary>
		public Berechtigungen() : base( ValidationRule.Stateless ) {}

		/// <summary>
		///     Erstellt eine Instanz der Klasse Berechtigungen
		/// </summary>
		/// <param name="validierung">Regel</param>
		public Berechtigungen( ValidationRule validierung ) : base( validierung ) {}

		#region Methoden

		#region Berechtigung löschen prüfen

		/// <summary>
		///     Berechtigung beim Löschen prüfen.
		/// </summary>
		/// <param name="mandant">Mandant</param>
		/// <param name="permissionName">Permission-Name</param>
		/// <param name="optionName">Darf in Mandantenfremden dokumenten GeschBuch Archiv</param>
		/// <returns>Berechtigung</returns>
		public bool CheckPermissionDelete( Mandant mandant, string permissionName, string optionName )
		{
			// A missing client returns false without adding an error, so callers cannot tell this
			// case apart from a denial by reading the error list.
			if (mandant == null)
				return false;

			// The check is made for the current user and client, with the option name passed
			// through unchanged. A denial adds one error and returns false.
			if (!mandant.Security.ValidateUserPrivilegeDelete( permissionName, optionName, mandant.Benutzer.Name, mandant.Id ))
			{
				base.AddError( "Sie haben keine Berechtigung, den Datensatz zu löschen." );
				return false;
			}

			return true;
		}

		#endregion Berechtigung löschen prüfen

		#region Berechtigung beim öffnen prüfen

		/// <summary>
		///     Berechtigung beim öffnen prüfen.
		/// </summary>
		/// <param name="mandant">Mandant</param>
		/// <param name="permissionName">Permission-Name</param>
		/// <param name="optionName">Darf in Mandantenfremden dokumenten GeschBuch Archiv</param>
		/// <returns>Berechtigung</returns>
		public bool CheckPermissionLoad( Mandant mandant, string permissionName, string optionName )
		{
			if (mandant == null)
				return false;

		// Same rule as the delete check, but for read rights. A null client returns false without
		// an error.
		if (!mandant.Security.ValidateUserPrivilegeRead( permissionName, optionName, mandant.Benutzer.Name, mandant.Id ))
			{
				base.AddError( "Sie haben keine Berechtigung, den Datensatz zu lesen." );
				return false;
			}

			return true;
		}

		#endregion Berechtigung beim öffnen prüfen

		#region Berechtigung Speichern prüfen

		/// <summary>
		///     Berechtigung beim Ändern und Hinzufügen prüfen.
		/// </summary>
		/// <param name="mandant">Mandant</param>
		/// <param name="permissionName">Permission-Name</param>
		/// <param name="optionName">Darf in Mandantenfremden dokumenten GeschBuch Archiv</param>
		/// <returns>Berechtigung</returns>
		public bool CheckPermissionUpdateInsert( Mandant mandant, string permissionName, string optionName )
		{
			if (mandant == null)
				return false;

		// Both update and insert rights are required. Update is checked first, so when both are
		// missing only the update error is recorded.
		if (!mandant.Security.ValidateUserPrivilegeUpdate( permissionName, optionName, mandant.Benutzer.Name, mandant.Id ))
			{
				base.AddError( "Sie haben keine Berechtigung den Datensatz zu ändern." );
				return false;
			}

			// Reached only if the update right was granted.
			if (!mandant.Security.ValidateUserPrivilegeInsert( permissionName, optionName, mandant.Benutzer.Name, mandant.Id ))
			{
				base.AddError( "Sie haben keine Berechtigung, den Datensatz anzulegen." );
				return false;
			}

			return true;
		}

		/// <summary>
		///     Berechtigung beim Ändern prüfen.
		/// </summary>
		/// <param name="mandant">Mandant</param>
		/// <param name="permissionName">Permission-Name</param>
		/// <param name="optionName">Darf in Mandantenfremden dokumenten GeschBuch Archiv</param>
		/// <returns>Berechtigung</returns>
		public bool CheckPermissionUpdate( Mandant mandant, string permissionName, string optionName )
		{
			// A null client returns false and records no error.
			if (mandant == null)
				return false;

			if (!mandant.Security.ValidateUserPrivilegeUpdate( permissionName, optionName, mandant.Benutzer.Name, mandant.Id ))
			{
				base.AddError( "Sie haben keine Berechtigung den Datensatz zu ändern." );
				return false;
			}

			return true;
		}

		/// <summary>
		///     Berechtigung beim hinzufügen prüfen.
		/// </summary>
		/// <param name="mandant">Mandant</param>
		/// <param name="permissionName">Permission-Name</param>
		/// <param name="optionName">Darf in Mandantenfremden dokumenten GeschBuch Archiv</param>
		/// <returns>Berechtigung</returns>
		public bool CheckPermissionInsert( Mandant mandant, string permissionName, string optionName )
		{
			// A null client returns false and records no error.
			if (mandant == null)
				return false;

			if (!mandant.Security.ValidateUserPrivilegeInsert( permissionName, optionName, mandant.Benutzer.Name, mandant.Id ))
			{
				base.AddError( "Sie haben keine Berechtigung, den Datensatz anzulegen." );
				return false;
			}

			return true;
		}

		#endregion Berechtigung Insert-/Update prüfen

		#endregion Methoden
	}

	/// <summary>
	/// Copies values between business objects and DataContainers by matching property names to
	/// field names through reflection.
	/// </summary>
	public static class DataContainerHelper
    {
		/// <exception cref="ArgumentException">Wenn der Logger nicht vom Typ NLog.Logger oder Renlarex.Core.Logging.ILogger ist wird diese Exception geworfen.</exception>
		/// <exception cref="Exception">Wenn der Property-Wert nicht vom Typ des Property konvertiert werden konnte.</exception>
		public static void FillBusinessObjectFromDataContainer<T, TL>(T dc, object bo, TL logger) where T : DataContainer where TL : class
		{
			// By default Timestamp and Uuid are never copied into the business object.
			FillBusinessObjectFromDataContainer( dc, bo, logger, null, new[] { "Timestamp", "Uuid" } );
		}

		// Füllt das übergebene Business-Objekt, und alle enthaltenen Properties mit Werten aus dem DataContainer
		/// <exception cref="ArgumentException">Wenn der Logger nicht vom Typ NLog.Logger oder Renlarex.Core.Logging.ILogger ist wird diese Exception geworfen.</exception>
		/// <exception cref="Exception">Wenn der Property-Wert nicht vom Typ des Property konvertiert werden konnte.</exception>
		public static void FillBusinessObjectFromDataContainer<T, TL>(T dc, object bo, TL logger, string namePrefix, string[] ignore = null) where T : DataContainer where TL : class
		{
			// Only the two logger types below are accepted, because the catch blocks can log only
			// through them. The check runs before anything is copied.
			if (!(logger is ILogger) && !(logger is global::NLog.ILogger))
				throw new ArgumentException("Logger muss vom Typ 'NLog.ILogger' oder 'Renlarex.Core.Logging.ILogger' sein.");

			var propertyDescriptors = TypeDescriptor.GetProperties( bo.GetType() );

			// The field entries are snapshotted with ToList. Each entry is handled on its own, and
			// the first failing conversion stops the remaining entries.
			dc.FieldEntries.ToList().ForEach( e =>
			{
				bool ignoreThisProp = false;

				// Prefix aus Feldname entfernen
				string fieldNameResult = e.Key;
				if (!string.IsNullOrEmpty( namePrefix ))
				{
					// With a prefix set, fields without it are skipped. For example, prefix "Pos"
					// maps "PosMenge" to property "Menge" and skips "Menge".
					if (!fieldNameResult.StartsWith( namePrefix ))
					{
						fieldNameResult = string.Empty;
						ignoreThisProp = true;
					}
					else
					{
						fieldNameResult = fieldNameResult.Substring( namePrefix.Length );
					}
				}

				// Eintraege ueberspringen, die in der Liste "ignore" enthalten sind
				if (ignore != null)
				{
					// The ignore list is matched case-insensitively against both the full field
					// name and the name with the prefix removed.
					if (ignore.Contains( e.Key, StringComparison.OrdinalIgnoreCase )) ignoreThisProp = true;
					else if (ignore.Contains( fieldNameResult, StringComparison.OrdinalIgnoreCase )) ignoreThisProp = true;
				}

				if (!ignoreThisProp)
				{
					// Property names are matched case-insensitively. With no match the field is
					// skipped silently.
					if (bo.GetType().GetProperties().Any( p => string.Equals( p.Name, fieldNameResult, StringComparison.OrdinalIgnoreCase ) ))
					{
						var pi = bo.GetType().GetProperties().FirstOrDefault( p => string.Equals( p.Name, fieldNameResult, StringComparison.OrdinalIgnoreCase ) );

						// Read-only properties are skipped, not reported.
						if (pi != null && pi.CanWrite)
						{
							PropertyDescriptor pd = propertyDescriptors.Find( pi.Name, false );
							Type nullableType = Nullable.GetUnderlyingType( pd.PropertyType );

							// Nullable target: a null value gives null. Other values are converted
							// to the underlying type.
							if (nullableType != null)
							{
								// Prüfung auf "Nullfähigen Typ
								// Die Ausnahme wandert hier nach oben - es soll nicht mehr der Default-Wert eingetragen werden!
								try
								{
									if (e.Value == null)
									{
										pi.SetValue( bo, null );
									}
									else
									{
										// bool
										if (nullableType == typeof( bool ))
										{
											pi.SetValue( bo, e.Value.ToBoolean() );
										}
										// byte
										else if (nullableType == typeof( byte ))
										{
											pi.SetValue( bo, e.Value.ToByte() );
										}
										// short
										else if (nullableType == typeof( short ))
										{
											pi.SetValue( bo, e.Value.ToInt16() );
										}
										// int
										else if (nullableType == typeof( int ))
										{
											pi.SetValue( bo, e.Value.ToInt32() );
										}
										// long
										else if (nullableType == typeof( long ))
										{
											pi.SetValue( bo, Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt64( e.Value ) );
										}
										// decimal
										else if (nullableType == typeof( decimal ))
										{
											pi.SetValue( bo, e.Value.ToDecimal() );
										}
										// double
										else if (nullableType == typeof( double ))
										{
											pi.SetValue( bo, e.Value.ToDouble() );
										}
										// DateTime
										else if (nullableType == typeof( DateTime ))
										{
											// A date whose OLE Automation value is 0 (30.12.1899)
											// is stored as null instead of as a real date.
											if (e.Value.IsDate() && e.Value.ToDateTime().ToOADate() == 0)
											{
												// "00.00.0000" komt bei Feldern von Enteprise (HostFields) häufiger vor
												pi.SetValue( bo, null, null );
											}
											else if (e.Value is DateTime && ((DateTime)e.Value) == DateTime.MinValue)
											{
												// DateTime.MinValue is also treated as "no date" for
												// nullable targets.
												pi.SetValue( bo, null, null );
											}
											else pi.SetValue( bo, e.Value.ToDateTime() );
										}
										// string
										else if (nullableType == typeof( string ))
										{
											pi.SetValue( bo, Conversion.ToString( e.Value ) );
										}
										// Enum
										else if (nullableType.IsEnum)
										{
											// Enums are parsed from the value's string form, so
											// both names and numeric strings are accepted.
											// Anything else throws and is rethrown below.
											Object o = Enum.Parse( nullableType.UnderlyingSystemType, Conversion.ToString( e.Value ) );
											pi.SetValue( bo, o, null );
										}
										// Generisch
										else
										{
											// unbekannter Typ
											pi.SetValue( bo, e.Value ?? null );
										}
									}
								}
								catch (Exception ex)
								{
									// The message names the property, its type and the target
									// type, so a failed transfer can be traced in the log.
									var msg = "FillBusinessObjectFromDataContainer: Property '" + pi.Name + "' vom Typ '" + pi.PropertyType.Name
												+ "' nicht in Businessobjekt vom Typ '" + bo.GetType().Name + "' übertragen. " + Environment.NewLine
												+ ex.Message;
									// Debug.Assert stops only debug builds. Release builds just
									// log and rethrow.
									Debug.Assert( false, msg );

									switch (logger)
									{
										case ILogger _logger:
											_logger.Error( msg );
											break;
										case global::NLog.ILogger nLogger:
											nLogger.Error( msg );
											break;
									}

									// Rethrown on purpose: a failed conversion must not leave a
									// default value in the object.
									throw;
								}
							}
							else
							{
								// Prüfung auf "Nicht Nullfähigen Typ
								try
								{
									// bool
									if (pi.PropertyType == typeof( bool ))
									{
										pi.SetValue( bo, e.Value.ToBoolean() );
									}
									// byte
									else if (pi.PropertyType == typeof( byte ))
									{
										pi.SetValue( bo, e.Value.ToByte() );
									}
									// short
									else if (pi.PropertyType == typeof( short ))
									{
										pi.SetValue( bo, e.Value.ToInt16() );
									}
									// int
									else if (pi.PropertyType == typeof( int ))
									{
										pi.SetValue( bo, e.Value.ToInt32() );
									}
									// long
									else if (pi.PropertyType == typeof( long ))
									{
										pi.SetValue( bo, Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt64( e.Value ) );
									}
									// decimal
									else if (pi.PropertyType == typeof( decimal ))
									{
										pi.SetValue( bo, e.Value.ToDecimal() );
									}
									// double
									else if (pi.PropertyType == typeof( double ))
									{
										pi.SetValue( bo, e.Value.ToDouble() );
									}
									// DateTime
									else if (pi.PropertyType == typeof( DateTime ))
									{
										// A non-nullable DateTime cannot hold null, so an OLE
										// Automation value of 0 becomes DateTime.MinValue here.
										if (e.Value.IsDate() && e.Value.ToDateTime().ToOADate() == 0) pi.SetValue( bo, DateTime.MinValue );
										else pi.SetValue( bo, e.Value.ToDateTime() );
									}
									// string
									else if (pi.PropertyType == typeof( string ))
									{
										pi.SetValue( bo, Conversion.ToString( e.Value ) );
									}
									// Enum
									else if (pi.PropertyType.IsEnum)
									{
										// Same enum parsing as the nullable branch, but against
										// the property type itself.
										Object o = Enum.Parse( pi.PropertyType, Conversion.ToString( e.Value ) );
										pi.SetValue( bo, o, null );
									}
									// Generisch
									else
									{
										// unbekannter Typ
										try
										{
											// Unknown types are assigned as they are. A type
											// mismatch throws from SetValue and reaches the outer
											// catch.
											pi.SetValue( bo, e.Value );
										}
										catch (Exception)
										{
											throw;
										}
									}
								}
								catch (Exception ex)
								{
									var msg = "FillBusinessObjectFromDataContainer: Property '" + pi.Name + "' vom Typ '" + pi.PropertyType.Name
											  + "' nicht in Businessobjekt vom Typ '" + bo.GetType().Name + "' übertragen. " + Environment.NewLine
											  + ex.Message;
									Debug.Assert( false, msg );

									switch (logger)
									{
										case ILogger _logger:
											_logger.Error( msg );
											break;
										case global::NLog.ILogger nLogger:
											nLogger.Error( msg );
											break;
									}

									// Failures are logged and rethrown so the caller sees the
									// first field that could not be transferred.
									throw;
								}
							}
						}
					}
				}
			} );
		}

		// Konvertiert ein Business-Objekt durch FillDataContainer in einen neuen DataContainer
		/// <exception cref="ArgumentException">Wenn der Logger nicht vom Typ NLog.Logger oder Renlarex.Core.Logging.ILogger ist wird diese Exception geworfen.</exception>
		/// <exception cref="Exception">Wenn der Property-Wert nicht vom Typ des Property konvertiert werden konnte.</exception>
		public static T ToDataContainer<T, TL>(object bo, TL logger) where T : DataContainer, new() where TL : class
		{
			// Creates the container and fills it with the default ignore list (Timestamp, Uuid).
			T datacontainer = new T();
			FillDataContainer( datacontainer, bo, logger );
			return datacontainer;
		}

		/// <exception cref="ArgumentException">Wenn der Logger nicht vom Typ NLog.Logger oder Renlarex.Core.Logging.ILogger ist wird diese Exception geworfen.</exception>
		/// <exception cref="Exception">Wenn der Property-Wert nicht vom Typ des Property konvertiert werden konnte.</exception>
		public static T ToDataContainer<T, TL>(object bo, TL logger, string namePrefix, string[] ignore = null) where T : DataContainer, new() where TL : class
		{
			// Creates the container and fills it using the given prefix and ignore list.
			T datacontainer = new T();
			FillDataContainer( datacontainer, bo, logger, namePrefix, ignore );
			return datacontainer;
		}

		/// <exception cref="ArgumentException">Wenn der Logger nicht vom Typ NLog.Logger oder Renlarex.Core.Logging.ILogger ist wird diese Exception geworfen.</exception>
		/// <exception cref="Exception">Wenn der Property-Wert nicht vom Typ des Property konvertiert werden konnte.</exception>
		public static void FillDataContainer<T, TL>(T datacontainer, object bo, TL logger) where T : DataContainer where TL : class
		{
			// By default Timestamp and Uuid are never written into the container.
			FillDataContainer( datacontainer, bo, logger, null, new[] { "Timestamp", "Uuid" } );
		}

		/// <exception cref="ArgumentException">Wenn der Logger nicht vom Typ NLog.Logger oder Renlarex.Core.Logging.ILogger ist wird diese Exception geworfen.</exception>
		/// <exception cref="Exception">Wenn der Property-Wert nicht vom Typ des Property konvertiert werden konnte.</exception>
		public static void FillDataContainer<T, TL>(T datacontainer, object bo, TL logger, string namePrefix, string[] ignore = null) where T : DataContainer where TL : class
		{
			if (!(logger is ILogger) && !(logger is global::NLog.ILogger))
				throw new ArgumentException("Logger muss vom Typ 'NLog.ILogger' oder 'Renlarex.Core.Logging.ILogger' sein.");

			// Every public property of the business object is written, including read-only ones.
			// The prefix is prepended to build the field name.
			bo.GetType().GetProperties().ToList().ForEach( p =>
			{
				bool fillThisProp = false;

				// Prefix anfuegen
				var fieldName = p.Name;
				if (!string.IsNullOrEmpty( namePrefix ))
				{
					fieldName = namePrefix + fieldName;
				}

				// Eintraege ueberspringen, die in der Liste "ignore" enthalten sind
				if (ignore != null)
				{
					// The ignore list is checked case-insensitively against both the bare property
					// name and the prefixed field name.
					if (ignore.Contains( p.Name, StringComparison.OrdinalIgnoreCase )) fillThisProp = true;
					else if (ignore.Contains( fieldName, StringComparison.OrdinalIgnoreCase )) fillThisProp = true;
				}

				if (!fillThisProp)
				{
					// Existing fields are set through Fill. Unknown field names are added through
					// the indexer, so new fields are created instead of raising an error.
					try
					{
						//Wir erlauben bei neuen Feldnamen keinen Fehler
						if (datacontainer.ContainsField( fieldName ))
							datacontainer.Fill( fieldName, p.GetValue( bo ) );
						else
							datacontainer[fieldName] = p.GetValue( bo );
					}
					catch (Exception ex)
					{
						// A property that cannot be read or written is logged, asserted in debug
						// builds, and rethrown.
						var msg = "FillDataContainer: Businessobjekt vom Typ '" + bo.GetType().Name + "', Property '" + p.Name + "' vom Typ '" + p.PropertyType.Name
								+ "' nicht in DataContainer übertragen. " + Environment.NewLine
								+ ex.Message;
						Debug.Assert( false, msg );

						switch (logger)
						{
							case ILogger _logger:
								_logger.Error( msg );
								break;
							case global::NLog.ILogger nLogger:
								nLogger.Error( msg );
								break;
						}

						throw;
					}
				}
			} );
		}

		// Wenn weitere Platzhalter in Sage100ActionData verwendet werden sollen, kann sich der Entwickler einfach einen neuen schreiben

		#region Platzhalter in Sage100ActionData

		public static void ClientInfosToContainer(ref ParameterBag bag, DataContainer dc)
		{
			// A null bag is replaced by a new one. Because it is passed by ref, the caller gets
			// that bag back, including any generated uuid.
			if (bag == null)
				bag = new ParameterBag();

			// An existing non-empty uuid is kept. Otherwise a new GUID is created and written back
			// to the bag so both sides share the same id.
			if (bag.ExistParameter( "$uuid" ) && !String.IsNullOrEmpty( bag.StringValues["$uuid"] ))
				dc.UuidValue = bag.StringValues["$uuid"];
			else
			{
				dc.UuidValue = Guid.NewGuid().ToString();
				bag.StringValues["$uuid"] = dc.UuidValue;
			}

			// The flags travel as short values in the bag. Any missing flag is written as false,
			// so the container always holds all three fields afterwards.
			if (bag.ExistParameter( "IsDirty" ))
			{
				dc["IsDirty"] = Convert.ToBoolean( bag.ShortValues["IsDirty"] );
			}
			else
			{
				dc["IsDirty"] = false;
			}

			if (bag.ExistParameter( "IsTemporarySaved" ))
			{
				dc["IsTemporarySaved"] = Convert.ToBoolean( bag.ShortValues["IsTemporarySaved"] );
			}
			else
			{
				dc["IsTemporarySaved"] = false;
			}

			if (bag.ExistParameter( "IsSelected" ))
			{
				dc["IsSelected"] = Convert.ToBoolean( bag.ShortValues["IsSelected"] );
			}
			else
			{
				dc["IsSelected"] = false;
			}

			// IsDeleted is applied only when true. A false value never resets an existing Delete
			// state.
			if (bag.ExistParameter( "IsDeleted" ))
			{
				var isDeleted = Convert.ToBoolean( bag.ShortValues["IsDeleted"] );
				if (isDeleted) dc.State = DataContainerState.Delete;
			}
		}

		/// <summary>
		/// The reverse of ClientInfosToContainer. A null bag is replaced and handed back through
		/// ref.
		/// </summary>
		public static void ContainerToClientInfos(ref ParameterBag bag, DataContainer dc)
		{
			if (bag == null)
				bag = new ParameterBag();

			bag.StringValues["$uuid"] = dc.UuidValue;

			// A missing field counts as false, and each flag is written as 0 or 1. For example,
			// IsDirty true becomes 1.
			var isDirty = false;
			if (dc.ContainsField( "IsDirty" ))
				isDirty = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToBoolean( dc["IsDirty"] );
			bag.ShortValues["IsDirty"] = Convert.ToInt16( isDirty );

			var isTemporarySaved = false;
			if (dc.ContainsField( "IsTemporarySaved" ))
				isTemporarySaved = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToBoolean( dc["IsTemporarySaved"] );
			bag.ShortValues["IsTemporarySaved"] = Convert.ToInt16( isTemporarySaved );

			var isSelected = false;
			if (dc.ContainsField( "IsSelected" ))
				isSelected = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToBoolean( dc["IsSelected"] );
			bag.ShortValues["IsSelected"] = Convert.ToInt16( isSelected );

			// The deleted flag comes from the container state, not from a field.
			var isDeleted = dc.State == DataContainerState.Delete;
			bag.ShortValues["IsDeleted"] = Convert.ToInt16( isDeleted );
		}

		#endregion Platzhalter in Sage100ActionData

		/// <summary>
		/// Zerlegt die Schluesselfelder im Sage100-Kontaxt: 'key1;key2;key3...'
		/// </summary>
		/// <param name="key"></param>
		/// <returns></returns>
		public static string[] DecodeKeys(string key)
		{
			// An empty or null key is handled like the key "0", so the result is the single
			// element "0".
			if (string.IsNullOrEmpty( key )) key = EncodeKeys( new[]{ "0" } );

			// Es koennen auch Bedingungen am Anfang und am Ende sein: "'P3;1'"
			key = key.Trim( '\'' );

			// Splitting on ';' is safe because Base64 output never contains ';'. Each part is
			// decoded separately.
			var vals = key.Split( ';' );

			// Base64 decodieren
			for (var i = 0; i <= vals.GetUpperBound( 0 ); i++)
				vals[i] = vals[i].Base64Decode();

			return vals;
		}

		/// <summary>
		/// Fasst Schluesselfelder im Sage100-Kontaxt zu einem String zusammen: 'key1;key2;key3...'
		/// </summary>
		/// <param name="keys"></param>
		/// <returns></returns>
		public static string EncodeKeys( params string[] keys )
		{
			// Each key is Base64-encoded and the results are joined with ';'. For ASCII input,
			// {"A","B"} gives "QQ==;Qg==". An empty array gives an empty string.
			string res = string.Empty;

			// Base64 encodieren
			for (int i = 0; i <= keys.GetUpperBound( 0 ); i++)
			{
				if (i > 0) res += ";";
				res += keys[i].Base64Encode();
			}

			return res;
		}
	}

    public static class ConverterTools
	{
		/// <summary>
		/// Helper-Funktion, die einen string in ein byte[] konvertiert.
		/// </summary>
		/// <param name="str"></param>
		/// <returns></returns>
		public static byte[] StringToByteArray( string str )
		{
			// Copies the raw UTF-16 code units, two bytes per char. For example, "AB" gives 4
			// bytes.
			byte[] data = new byte[str.Length * 2];
			System.Buffer.BlockCopy( str.ToCharArray(), 0, data, 0, data.Length );
			return data;
		}

		/// <summary>
		/// Konvertiert ein byte[] in einen String.
		/// </summary>
		/// <param name="bytes"></param>
		/// <returns></returns>
		public static string ByteArrayToString( byte[] bytes )
		{
			// The reverse of StringToByteArray: two bytes form one char.
			char[] data = new char[bytes.Length / 2];
			System.Buffer.BlockCopy( bytes, 0, data, 0, bytes.Length );
			return new string( data );
		}

		/// <summary>
		/// Konvertiert ein byte[] in einen String.
		/// </summary>
		/// <param name="bytes"></param>
		/// <returns></returns>
		public static string ByteArrayToString2( byte[] bytes )
		{
			// Gives hex pairs joined by '-', for example {1, 255} gives "01-FF". This is not the
			// reverse of StringToByteArray.
			return BitConverter.ToString( bytes );
		}
    }

	/// <summary>
	/// Hilfsklasse zum Auslesen von Werten aus einem DataContainer.
	/// </summary>
	public class DataContainerTools
	{
		/// <summary>
		/// A missing field gives 0. A present value must be convertible by Convert.ToInt16,
		/// otherwise it throws.
		/// </summary>
		public static short GetInt16(DataContainer dc, string name)
		{
			object value;
			if (dc.TryGetValue( name, out value ))
			{
				return Convert.ToInt16( value );
			}

			return 0;
		}

		/// <summary>
		/// Liest im DataContainer den Wert eines Felds als Int32 aus.
		/// </summary>
		/// <param name="dc">DataContainer mit den zu ziehenden Daten</param>
		/// <param name="name">Name des Datencontainer-Felds</param>
		/// <returns>Wert des Container-Felds</returns>
		public static int GetInt32(DataContainer dc, string name)
		{
			// A missing field gives 0, so callers cannot tell a missing field from a stored 0.
			object value;
			if (dc.TryGetValue( name, out value ))
			{
				return Convert.ToInt32( value );
			}

			return 0;
		}

		#region Nullable


		/// <summary>
		/// A missing field, a null value, or a value whose string form is empty all give null.
		/// </summary>
		public static bool? GetNullableBool(DataContainer dc, string name)
		{
			object value;
			if (dc.TryGetValue( name, out value ))
			{
				if(value == null)
					return null;
				else if(string.IsNullOrEmpty(Conversion.ToString( value )))
					return null;
				else
					return Conversion.ToBoolean( value );
			}

			return null;
		}

		/// <summary>
		/// Same null rules as GetNullableBool, but the result is the database boolean as a short.
		/// </summary>
		public static short? GetNullableDbBoolean( DataContainer dc, string name )
		{
			object value;
			if (dc.TryGetValue( name, out value ))
			{
				if (value == null)
					return null;
				else if (string.IsNullOrEmpty( Conversion.ToString( value ) ))
					return null;
				else
					return Conversion.ToDBBoolean( value );
			}

			return null;
		}

		/// <summary>
		/// Same null rules. Parsing ignores culture, so "0.2" is read as 0.2 under German settings
		/// as well.
		/// </summary>
		public static decimal? GetNullableDecimal(DataContainer dc, string name)
		{
			object value;
			if (dc.TryGetValue( name, out value ))
			{
				if (value == null)
					return null;
				else if (string.IsNullOrEmpty( Conversion.ToString( value ) ))
					return null;
				else
					//We use here ignore globalization to be able to retrieve string "0.2" as decimal 
					return Conversion.ToDecimal( value, true );
			}

			return null;
		}

		/// <summary>
		/// Same null rules. Other values go through Convert.ToInt16 and throw if out of range.
		/// </summary>
		public static short? GetNullableInt16(DataContainer dc, string name)
		{
			object value;
			if (dc.TryGetValue( name, out value ))
			{
				if (value == null)
					return null;
				else if (string.IsNullOrEmpty( Conversion.ToString( value ) ))
					return null;
				else
					return Convert.ToInt16( value );

			}

			return null;
		}

		/// <summary>
		/// Same null rules. Other values go through Convert.ToInt32.
		/// </summary>
		public static int? GetNullableInt32(DataContainer dc, string name)
		{
			object value;
			if (dc.TryGetValue( name, out value ))
			{
				if(value == null)
					return null;
				else if(string.IsNullOrEmpty(Conversion.ToString( value )))
					return null;
				else
					return Convert.ToInt32( value );
			}

			return null;
		}
		#endregion

	}

    public static class DataServiceHelper
    {
		public static void CopyIsDirtyTag(ParameterBag bagFrom, ParameterBag bagTo)
		{
			// Copies only if the source has the tag, so an existing value in the target is never
			// cleared.
			if(bagFrom.ExistParameter("IsDirty"))
				bagTo.ShortValues["IsDirty"] = bagFrom.ShortValues["IsDirty"];
		}

		public static void CopyUuidTag(ParameterBag bagFrom, ParameterBag bagTo)
		{
			// Copies only if the source has the tag. An absent uuid leaves the target unchanged.
			if(bagFrom.ExistParameter("$uuid"))
				bagTo.StringValues["$uuid"] = bagFrom.StringValues["$uuid"];
		}

		public static void CopyDataServiceTags(ParameterBag bagFrom, ParameterBag bagTo, string[] tags)
		{
			// A null or empty tag list copies nothing.
			var tagsRequested = (tags == null || tags.Length == 0 ? false : true);
			if (!tagsRequested)
				return;

			// Boolean tags are stored in ShortValues and the uuid in StringValues, which is why
			// they are copied in separate loops.
			var tagsBoolean = new List<string>()
			{
				"IsDeleted",
				"IsDirty",
				"IsSelected",
				"IsTemporarySaved"
			};
			var tagsString = new List<string>()
			{
				"$uuid"
			};

			var tagsAll = new List<string>();
			tagsAll.AddRange( tagsBoolean );
			tagsAll.AddRange( tagsString );

			// All requested tags are validated before any copy, so one unsupported tag aborts the
			// call with nothing copied.
			foreach (var t in tags)
			{
				if (!tagsAll.Contains( t, StringComparison.InvariantCultureIgnoreCase ))
				{
					throw new NotSupportedException( "Tag '" + t + "' nicht unterstützt." );
				}
			}

			// Requested tags missing in the source are skipped, not cleared in the target.
			foreach (var t in tagsBoolean)
			{
				if (tags.Contains( t, StringComparison.InvariantCultureIgnoreCase))
					if (bagFrom.ExistParameter( t ))
						bagTo.ShortValues[t] = bagFrom.ShortValues[t];
			}

			foreach (var t in tagsString)
			{
				if (tags.Contains( t, StringComparison.InvariantCultureIgnoreCase ))
					if (bagFrom.ExistParameter( t ))
						bagTo.StringValues[t] = bagFrom.StringValues[t];
			}
		}

		/// <summary>
		/// Gibt true, false oder null zurück. null lässt sich zwar in schall nicht abfragen deshalb liefern wir null nur als Empfehlung
		/// </summary>
		/// <param name="bag"></param>
		/// <returns></returns>
		public static bool? GetIsDirtyTag(ParameterBag bag)
		{
			// A missing tag gives null, which lets callers tell "not sent" apart from false.
			if (!bag.ExistParameter( "IsDirty" ))
				return null;
			else
				return Conversion.ToBoolean( bag.ShortValues["IsDirty"] );
		}

		/// <summary>
		/// Gibt die Uuid aus dem ParameterBag zurück, oder einen leeren String, wenn keine vorhanden ist.
		/// </summary>
		/// <param name="bag"></param>
		/// <returns></returns>
		public static string GetUuid(ParameterBag bag)
		{
			// A missing uuid gives an empty string, never null.
			if (!bag.ExistParameter( "$uuid" ))
				return string.Empty;
			else
				return Conversion.ToString( bag.StringValues["$uuid"] );
		}

		#region RepresentationInformationBuilder

		/// <summary>
		/// Hilfsklasse, mit der in Abhängigkeit der übergebenen Strukturen ein RepresentationInformationBuilder erzeugt werden kann
		/// </summary>
		/// <param name="allFieldsAsDisabled"></param>
		/// <param name="metadataAsDataStructure"></param>
		/// <param name="metadataDataEditPart"></param>
		/// <returns></returns>
		public static RepresentationInformationBuilder CreateRepresentationInformationBuilder(bool allFieldsAsDisabled, DataStructure metadataAsDataStructure,
			DataEditPart metadataDataEditPart)
		{
			// Builds the hidden, disabled and read-only field lists from the edit-part metadata
			// and the data structure metadata.
			RepresentationInformationBuilder representation = new RepresentationInformationBuilder();

			var datastructureFields = new Dictionary<string, DataStructureField>();
			if (metadataAsDataStructure != null)
			{
				// ToDictionary throws if the data structure contains two fields with the same
				// name.
				datastructureFields = metadataAsDataStructure.Fields.ToDictionary( f => (string)f.Name );
			}

			if (metadataDataEditPart != null)
			{
				foreach (DataEditPartField p in metadataDataEditPart.Fields)
				{
					// Never-visible fields get no entry at all, so they are not marked hidden,
					// disabled or read-only.
					if (p.Visibility == Visibility.Never)
					{
						//Never visible
					}
					else
					{
						//Always or Conditional visible
						if (p.Visibility != Visibility.Always)
							representation.AddHiddenFields( p.Name );

						if (allFieldsAsDisabled || p.IsDisabled)
						{
							// This one field name is never added to the disabled list, even when
							// all fields are disabled.
							if (string.CompareOrdinal( p.Name, "XXXXXIstAbschlussEndgueltig" ) == 0)
							{
							}
							else
								representation.AddDisabledFields( p.Name );
						}

						// Read-only comes from the data structure and applies only to fields that
						// also appear in the edit part.
						if (datastructureFields.TryGetValue( p.Name, out var metaField ))
						{
							if (metaField?.IsReadOnly == true)
								representation.AddReadOnlyFields( p.Name );
						}
					}
				}
			}

			return representation;
		}

		#endregion
    }
}
