/*
 * Declares COM interfaces that let managed code drive DAO's Database, Fields and Recordset
 * objects. Each interface is bound to its COM class by its Guid, and each member is reached
 * through its DispId. The print helpers use a Database's TableDefs to check for and create tables,
 * and they run DDL through Execute. They write rows by opening a Recordset, calling AddNew,
 * setting values through the Fields indexer, then calling Update and Close. Optional parameters
 * are marshalled as VARIANTs, so callers can pass Type.Missing for arguments they leave to DAO.
 */
using DAO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace DAO
{
	[ComImport()]
	[DefaultMember("TableDefs")]
	[Guid("00000071-0000-0010-8000-00AA006D2EA4")]
	[TypeIdentifier()]
	public interface Database : _DAO
	{
		
		[DispId(0)]
		TableDefs TableDefs
		{
			
			[return: MarshalAs(UnmanagedType.Interface)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(0)]
			get;
		}
		
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809359)]
		void Execute(
			[In()]
			[MarshalAs(UnmanagedType.BStr)]
			string Query,
			[In()]
			[Optional()]
			[MarshalAs(UnmanagedType.Struct)]
			object Options);
		
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809383)]
		[return: MarshalAs(UnmanagedType.Interface)]
		Recordset OpenRecordset(
			[In()]
			[MarshalAs(UnmanagedType.BStr)]
			string Name,
			[In()]
			[Optional()]
			[MarshalAs(UnmanagedType.Struct)]
			object Type,
			[In()]
			[Optional()]
			[MarshalAs(UnmanagedType.Struct)]
			object Options,
			[In()]
			[Optional()]
			[MarshalAs(UnmanagedType.Struct)]
			object LockEdit);
	}
	
	[ComImport()]
	[Guid("00000053-0000-0010-8000-00AA006D2EA4")]
	[TypeIdentifier()]
	public interface Fields : _DynaCollection
	{
		
		/// <summary>
		/// The key is passed as a VARIANT, so a column name string such as "ID" works as well as a
		/// number.
		/// </summary>
		[DispId(0)]
		Field this[[In()] [MarshalAs(UnmanagedType.Struct)] object Item]
		{
			
			[return: MarshalAs(UnmanagedType.Interface)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(0)]
			get;
		}
		
	}
	
	[ComImport()]
	[Guid("00000031-0000-0010-8000-00AA006D2EA4")]
	[DefaultMember("Fields")]
	[TypeIdentifier()]
	public interface Recordset : _DAO
	{
		
		[DispId(101)]
		bool BOF
		{
			
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(101)]
			get;
		}
		
		[DispId(105)]
		bool EOF
		{
			
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(105)]
			get;
		}
		
		[DispId(0)]
		Fields Fields
		{
			
			[return: MarshalAs(UnmanagedType.Interface)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(0)]
			get;
		}
		
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(132)]
		void AddNew();
		
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(133)]
		void Close();
		
		/// <summary>
		/// Callers pass UpdateType 1 and Force false explicitly, which are the same values as these
		/// defaults.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(168)]
		void Update(
			[In()]
			int UpdateType=1,
			[In()]
			bool Force=false);
	}
}
