/*
 * Declares the COM interface for a recordset, extending Recordset21 with cursor movement, editing,
 * batch updates, searching, string export and persistence. Every method is InternalCall and is
 * forwarded to the COM object by DispId and slot order. Optional untyped arguments are marshaled
 * as VARIANTs. Three members prefixed _x sit beside the public Resync, Clone and Save, with
 * different DispIds and different parameters.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ADODB
{
	/// <summary>
	/// Recordset21's members occupy the first slots, so the methods here follow them in declaration
	/// order. Moving or inserting a member shifts every later slot.
	/// </summary>
	[TypeLibType(4288)]
	[Guid("00000556-0000-0010-8000-00AA006D2EA4")]
	[ComImport]
	public interface _Recordset : Recordset21
	{
		/// <summary>
		/// ActiveConnection is assigned from a VARIANT, so one setter accepts both a string and an
		/// object.
		/// </summary>
		[DispId(1001)]
		[SpecialName]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void let_ActiveConnection([In][MarshalAs(UnmanagedType.Struct)] object pvar);

		[DispId(1011)]
		[SpecialName]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void let_Source([In][MarshalAs(UnmanagedType.BStr)] string pvSource);

		[DispId(1012)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void AddNew([In][Optional][MarshalAs(UnmanagedType.Struct)] object FieldList, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Values);

		[DispId(1013)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void CancelUpdate();

		[DispId(1014)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Close();

		[DispId(1015)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Delete([In] AffectEnum AffectRecords = AffectEnum.adAffectCurrent);

		/// <summary>
		/// When Rows is omitted, -1 is sent. Start and Fields are VARIANTs, and the rows come back
		/// as a VARIANT that the caller must cast.
		/// </summary>
		[DispId(1016)]
		[return: MarshalAs(UnmanagedType.Struct)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		object GetRows([In][Optional][DefaultParameterValue(-1)] int Rows, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Start, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Fields);

		[DispId(1017)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Move([In] int NumRecords, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Start);

		[DispId(1018)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void MoveNext();

		[DispId(1019)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void MovePrevious();

		[DispId(1020)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void MoveFirst();

		[DispId(1021)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void MoveLast();

		/// <summary>
		/// CursorType, LockType and Options use C# default values rather than Optional attributes.
		/// For example, an omitted Options arrives as -1.
		/// </summary>
		[DispId(1022)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Open([In][Optional][MarshalAs(UnmanagedType.Struct)] object Source, [In][Optional][MarshalAs(UnmanagedType.Struct)] object ActiveConnection, [In] CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified, [In] LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, [In] int Options = -1);

		[DispId(1023)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Requery([In] int Options = -1);

		/// <summary>
		/// This is separate from Resync at DispId 1024: it takes only AffectRecords and carries a
		/// TypeLibFunc flag.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[TypeLibFunc((short)64)]
		[DispId(1610809378)]
		void _xResync([In] AffectEnum AffectRecords = AffectEnum.adAffectAll);

		[DispId(1025)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Update([In][Optional][MarshalAs(UnmanagedType.Struct)] object Fields, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Values);

		/// <summary>
		/// Unlike Clone at DispId 1034, which defaults LockType to adLockUnspecified, this member
		/// takes no lock type.
		/// </summary>
		[TypeLibFunc((short)64)]
		[DispId(1610809392)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		Recordset _xClone();

		[DispId(1035)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void UpdateBatch([In] AffectEnum AffectRecords = AffectEnum.adAffectAll);

		[DispId(1049)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void CancelBatch([In] AffectEnum AffectRecords = AffectEnum.adAffectAll);

		/// <summary>
		/// RecordsAffected is an out VARIANT, so C# callers must still supply a variable even
		/// though it is marked Optional. The next result set is returned as a Recordset.
		/// </summary>
		[return: MarshalAs(UnmanagedType.Interface)]
		[DispId(1052)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		Recordset NextRecordset([Optional][MarshalAs(UnmanagedType.Struct)] out object RecordsAffected);

		[DispId(1036)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		bool Supports([In] CursorOptionEnum CursorOptions);

		/// <summary>
		/// Only Criteria is required. SkipRecords defaults to 0, and the search runs forward unless
		/// SearchDirection is given; Start is an optional VARIANT position.
		/// </summary>
		[DispId(1058)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Find([In][MarshalAs(UnmanagedType.BStr)] string Criteria, [In][Optional][DefaultParameterValue(0)] int SkipRecords, [In][Optional][DefaultParameterValue(SearchDirectionEnum.adSearchForward)] SearchDirectionEnum SearchDirection, [In][Optional][MarshalAs(UnmanagedType.Struct)] object Start);

		[DispId(1055)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Cancel();

		/// <summary>
		/// This takes the file name as a BSTR, whereas Save below takes a VARIANT Destination. Both
		/// default PersistFormat to adPersistADTG.
		/// </summary>
		[DispId(1610874883)]
		[TypeLibFunc((short)64)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void _xSave([In][Optional][MarshalAs(UnmanagedType.BStr)] string FileName, [In] PersistFormatEnum PersistFormat = PersistFormatEnum.adPersistADTG);

		/// <summary>
		/// Omitted arguments give the adClipString format and a NumRows of -1. The delimiter and
		/// null-expression strings have no stated default.
		/// </summary>
		[DispId(1062)]
		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		string GetString([In][Optional][DefaultParameterValue(StringFormatEnum.adClipString)] StringFormatEnum StringFormat, [In][Optional][DefaultParameterValue(-1)] int NumRows, [In][Optional][MarshalAs(UnmanagedType.BStr)] string ColumnDelimeter, [In][Optional][MarshalAs(UnmanagedType.BStr)] string RowDelimeter, [In][Optional][MarshalAs(UnmanagedType.BStr)] string NullExpr);

		[DispId(1065)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		CompareEnum CompareBookmarks([In][MarshalAs(UnmanagedType.Struct)] object Bookmark1, [In][MarshalAs(UnmanagedType.Struct)] object Bookmark2);

		[return: MarshalAs(UnmanagedType.Interface)]
		[DispId(1034)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		Recordset Clone([In] LockTypeEnum LockType = LockTypeEnum.adLockUnspecified);

		[DispId(1024)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Resync([In] AffectEnum AffectRecords = AffectEnum.adAffectAll, [In] ResyncEnum ResyncValues = ResyncEnum.adResyncAllValues);

		[DispId(1066)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Seek([In][MarshalAs(UnmanagedType.Struct)] object KeyValues, [In] SeekEnum SeekOption = SeekEnum.adSeekFirstEQ);

		[DispId(1057)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Save([In][Optional][MarshalAs(UnmanagedType.Struct)] object Destination, [In] PersistFormatEnum PersistFormat = PersistFormatEnum.adPersistADTG);
	}
}
