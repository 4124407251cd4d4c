/*
 * Declares the COM interface for a stream object, covering binary and text reads and writes,
 * loading from and saving to files, and copying into another Stream. No base interface is
 * declared, and each InternalCall method is dispatched to the COM object by DispId.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ADODB
{
	[Guid("00000565-0000-0010-8000-00AA006D2EA4")]
	[TypeLibType(4176)]
	[ComImport]
	public interface _Stream
	{
		/// <summary>
		/// The bytes come back inside a VARIANT. Omitting NumBytes sends -1, and ReadText and
		/// CopyTo use the same -1 default for their counts.
		/// </summary>
		[DispId(9)]
		[return: MarshalAs(UnmanagedType.Struct)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		object Read([In] int NumBytes = -1);

		[DispId(10)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Open([In][Optional][MarshalAs(UnmanagedType.Struct)] object Source, [In][Optional][DefaultParameterValue(ConnectModeEnum.adModeUnknown)] ConnectModeEnum Mode, [In][Optional][DefaultParameterValue(StreamOpenOptionsEnum.adOpenStreamUnspecified)] StreamOpenOptionsEnum Options, [In][Optional][MarshalAs(UnmanagedType.BStr)] string UserName, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Password);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(11)]
		void Close();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(12)]
		void SkipLine();

		[DispId(13)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Write([In][MarshalAs(UnmanagedType.Struct)] object Buffer);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(14)]
		void SetEOS();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(15)]
		void CopyTo([In][MarshalAs(UnmanagedType.Interface)] Stream DestStream, [In] int CharNumber = -1);

		[DispId(16)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Flush();

		/// <summary>
		/// FileName is required and travels as a BSTR. An omitted Options sends
		/// adSaveCreateNotExist.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(17)]
		void SaveToFile([In][MarshalAs(UnmanagedType.BStr)] string FileName, [In] SaveOptionsEnum Options = SaveOptionsEnum.adSaveCreateNotExist);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(18)]
		void LoadFromFile([In][MarshalAs(UnmanagedType.BStr)] string FileName);

		[DispId(19)]
		[return: MarshalAs(UnmanagedType.BStr)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		string ReadText([In] int NumChars = -1);

		/// <summary>
		/// An omitted Options sends adWriteChar.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(20)]
		void WriteText([In][MarshalAs(UnmanagedType.BStr)] string Data, [In] StreamWriteEnum Options = StreamWriteEnum.adWriteChar);

		[DispId(21)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Cancel();
	}
}
