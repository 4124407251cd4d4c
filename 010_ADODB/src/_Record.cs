/*
 * Declares the COM interface through which managed code drives a record object. Every method is
 * InternalCall, so its calls go to the underlying COM object by DispId rather than to managed
 * bodies. The interface extends _ADO, strings cross as BSTRs, and loosely typed arguments and
 * results cross as VARIANTs.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ADODB
{
	/// <summary>
	/// The GUID must match the interface ID the COM object answers to. With ComImport, declaration
	/// order fixes the slot each call uses, so reordering or inserting members shifts every later
	/// call.
	/// </summary>
	[TypeLibType(4176)]
	[DefaultMember("Fields")]
	[Guid("00000562-0000-0010-8000-00AA006D2EA4")]
	[ComImport]
	public interface _Record : _ADO
	{
		/// <summary>
		/// get_, let_ and set_ all carry DispId 1, which makes them one property. let_ assigns a
		/// string by value, set_ assigns a Connection reference, and get_ returns the current value
		/// as a VARIANT.
		/// </summary>
		[DispId(1)]
		[SpecialName]
		[return: MarshalAs(UnmanagedType.Struct)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		object get_ActiveConnection();

		[DispId(1)]
		[SpecialName]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void let_ActiveConnection([In][MarshalAs(UnmanagedType.BStr)] string pvar);

		[DispId(1)]
		[SpecialName]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void set_ActiveConnection([In][MarshalAs(UnmanagedType.Interface)] Connection pvar);

		[DispId(3)]
		[SpecialName]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void let_Source([In][MarshalAs(UnmanagedType.BStr)] string pvar);

		/// <summary>
		/// An omitted Source or Destination arrives as an empty string through
		/// DefaultParameterValue. UserName, Password and Async have no stated default, and the
		/// result comes back as a BSTR.
		/// </summary>
		[DispId(6)]
		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		string MoveRecord([In][Optional][DefaultParameterValue("")][MarshalAs(UnmanagedType.BStr)] string Source, [In][Optional][DefaultParameterValue("")][MarshalAs(UnmanagedType.BStr)] string Destination, [In][Optional][MarshalAs(UnmanagedType.BStr)] string UserName, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Password, [In][Optional][DefaultParameterValue(MoveRecordOptionsEnum.adMoveUnspecified)] MoveRecordOptionsEnum Options, [In][Optional] bool Async);

		[DispId(7)]
		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		string CopyRecord([In][Optional][DefaultParameterValue("")][MarshalAs(UnmanagedType.BStr)] string Source, [In][Optional][DefaultParameterValue("")][MarshalAs(UnmanagedType.BStr)] string Destination, [In][Optional][MarshalAs(UnmanagedType.BStr)] string UserName, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Password, [In][Optional][DefaultParameterValue(CopyRecordOptionsEnum.adCopyUnspecified)] CopyRecordOptionsEnum Options, [In][Optional] bool Async);

		[DispId(8)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void DeleteRecord([In][Optional][MarshalAs(UnmanagedType.BStr)] string Source, [In][Optional] bool Async);

		/// <summary>
		/// Source and ActiveConnection are VARIANTs, so either a string or an object can be passed.
		/// CreateOptions falls back to adFailIfNotExists when it is omitted.
		/// </summary>
		[DispId(9)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Open([In][Optional][MarshalAs(UnmanagedType.Struct)] object Source, [In][Optional][MarshalAs(UnmanagedType.Struct)] object ActiveConnection, [In][Optional] ConnectModeEnum Mode, [In][Optional][DefaultParameterValue(RecordCreateOptionsEnum.adFailIfNotExists)] RecordCreateOptionsEnum CreateOptions, [In][Optional][DefaultParameterValue(RecordOpenOptionsEnum.adOpenRecordUnspecified)] RecordOpenOptionsEnum Options, [In][Optional][MarshalAs(UnmanagedType.BStr)] string UserName, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Password);

		[DispId(10)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Close();

		[DispId(12)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		Recordset GetChildren();

		[DispId(13)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Cancel();
	}
}
