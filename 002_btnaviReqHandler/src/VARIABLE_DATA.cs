/*
 * Moves variable-length byte data between managed arrays and unmanaged memory. VARIABLE_DATA owns
 * an unmanaged copy reached through a pointer, and VariableData takes a managed snapshot of that
 * copy and reads it as Shift-JIS text.
 */
using System;
using System.Data;
using System.Runtime.InteropServices;
using System.Text;

namespace btnaviReqHandler {
	/// <summary>
	/// 可変長データです。ネイティブ側では長さとバイト列へのポインタが並びます(64 ビットでは 12 バイト)。
	/// receipt に設定したバイト列はアンマネージ メモリに複写され、Free で解放します。
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	public class VARIABLE_DATA {
		public int length;
		private IntPtr pointer_;

		public VARIABLE_DATA(int length, sbyte[] receipt) {
			// The setter makes length the array size, but the argument is assigned after it, so
			// the argument is the value that stays.
			this.receipt = receipt;
			this.length = length;
		}

		/// <summary>
		/// ポインタの指すバイト列の複写を取得します。設定すると length も合わせます。
		/// </summary>
		public sbyte[] receipt {
			get {
				if( pointer_ == IntPtr.Zero ) {
					return null;
				}
				byte[] buf = new byte[length];
				Marshal.Copy(pointer_, buf, 0, length);
				// Each read returns a new copy, detached from the unmanaged bytes.
				return (sbyte[])(Array)buf;
			}
			set {
				// Freeing first releases any earlier block, and a null value leaves the pointer
				// zero and length 0.
				Free();
				length = ( value != null ) ? value.Length : 0;
				if( value != null ) {
					// At least one byte is allocated, so an empty array still gives a non-zero
					// pointer and reads back as an empty array, not null.
					pointer_ = Marshal.AllocHGlobal(Math.Max(value.Length, 1));
					Marshal.Copy((byte[])(Array)value, 0, pointer_, value.Length);
				}
			}
		}

		/// <summary>
		/// receipt の設定で確保したメモリを解放します。
		/// </summary>
		internal void Free() {
			if( pointer_ != IntPtr.Zero ) {
				Marshal.FreeHGlobal(pointer_);
				pointer_ = IntPtr.Zero;
			}
		}
	}

	/// <summary>
	/// 可変長データの複写です。文字列(Shift-JIS、最初の NUL まで)として読めます。
	/// </summary>
	public class VariableData {
		internal static readonly Encoding Encoding = Encoding.GetEncoding(932);

		private byte[] data_;

		public VariableData(VARIABLE_DATA data) {
			sbyte[] r = ( data != null ) ? data.receipt : null;
			data_ = ( r != null ) ? (byte[])(Array)r : new byte[0];
		}

		public override string ToString() {
			string s = Encoding.GetString(data_);
			int nul = s.IndexOf('\0');
			// For example, the bytes 61 62 00 63 decode to "ab".
			return ( nul < 0 ) ? s : s.Substring(0, nul);
		}

		public static implicit operator string(VariableData v) {
			return ( v != null ) ? v.ToString() : null;
		}

		/// <summary>
		/// Always returns three non-null entries, and a null input reads as an empty string.
		/// </summary>
		internal static VariableData[] Options(VARIABLE_DATA option0, VARIABLE_DATA option1, VARIABLE_DATA option2) {
			return new VariableData[] { new VariableData(option0), new VariableData(option1), new VariableData(option2) };
		}
	}

	/// <summary>
	/// 要求のレコードを表に展開したものです。
	/// </summary>
	public class Variables {
		private DataTable table_;

		public Variables(DataTable table) {
			table_ = table;
		}
	}
}
