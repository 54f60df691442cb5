/*
 * Managed wrappers for a field record and a file descriptor, each holding one sequentially
 * laid-out struct behind properties. Their IResponse methods marshal that struct into newly
 * allocated unmanaged memory and return the pointer without freeing it.
 */
using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal struct HRCL_FIELD {
		public const int sizeofstruct = 12;
		public ushort index;
		public byte   operation;
		/// <summary>
		/// The ushort and byte take three bytes; dmy brings the total to four, so data starts on a
		/// 4-byte boundary.
		/// </summary>
		private byte  dmy;
		public VARIABLE_DATA data;
	}

	/// <summary>
	/// プロパティを介して HRCL_FIELD の情報にアクセスする、マネージド ラッパーを定義します。
	/// </summary>
	public class BTHRCLField : IResponse {
		#region フィールド

		private HRCL_FIELD field_;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		public BTHRCLField() {
			field_.index = 0;
			field_.operation = 0;
			// Starts with length 0 and no bytes, so Length reads 0 until data arrives.
			field_.data = new VARIABLE_DATA(0, null);
		}

		~BTHRCLField() {
			// The finalizer releases whatever data.Free releases; the struct itself needs no
			// cleanup.
			field_.data.Free();
		}

		#endregion

		#region プロパティ

		/// <summary>
		/// 項目位置を取得または設定します。
		/// </summary>
		public int Index {
			get { return field_.index; }
			// Stored in 16 bits to match the native index field.
			set { field_.index = (ushort)value; }
		}

		/// <summary>
		/// フィールドの評価操作を取得または設定します。
		/// </summary>
		public ArithmeticOperation Operation {
			get { return (ArithmeticOperation)field_.operation; }
			set { field_.operation = (byte)value; }
		}

		/// <summary>
		/// 署名付きバイトの配列を取得または設定します。
		/// </summary>
		public sbyte[] Receipt {
			get { return field_.data.receipt; }
			set { field_.data.receipt = value; }
		}
		
		/// <summary>
		/// 受渡し情報の長さ(バイト単位)を取得します。
		/// </summary>
		public int Length {
			get { return field_.data.length; }
		}

		/// <summary>
		/// 値を文字列(Shift-JIS)で取得または設定します。
		/// </summary>
		public string Value {
			get { return new VariableData(field_.data); }
			// Null is encoded as an empty string. The byte[] is reused as sbyte[] through an Array
			// cast, so no copy is made.
			set { Receipt = (sbyte[])(Array)VariableData.Encoding.GetBytes(value ?? ""); }
		}

		#endregion

		#region IResponse メンバ

		int IResponse.GetStructSize() {
			return Marshal.SizeOf(field_);
		}

		IntPtr IResponse.GetStructPointer() {
			// The memory is fresh, so StructureToPtr is told there is no old content to release.
			IntPtr ip = Marshal.AllocHGlobal(((IResponse)this).GetStructSize());
			Marshal.StructureToPtr(field_, ip, false);

			return ip;
		}

		#endregion
	}

	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal struct HRCL_A_FILE {
		/// <summary>
		/// ディレクトリパス
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=63*2+1)]
		public string		pc_path;
		/// <summary>
		/// Pads the 127-byte ANSI path to 128 bytes.
		/// </summary>
		private byte		dmy1;
		/// <summary>
		/// ファイル名
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=63*2+1)]
		public string		pc_filename;
		/// <summary>
		/// Pads the file name to 128 bytes in the same way, so ht_filename stays aligned with the
		/// native layout.
		/// </summary>
		private byte		dmy2;
		/// <summary>
		/// DB名
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=16*2+4)]
		public string		ht_filename;
	}

	/// <summary>
	/// ファイル情報を保持するデータ構造体です。
	/// </summary>
	public class BTAFile : IResponse {
		#region フィールド

		private HRCL_A_FILE file_;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		public BTAFile() { }

		#endregion

		#region プロパティ

		/// <summary>
		/// ファイル名を取得または設定します。
		/// </summary>
		public string FileName {
			get { return file_.pc_filename; }
			set { file_.pc_filename = value; }
		}

		/// <summary>
		/// ディレクトリパスを取得または設定します。
		/// </summary>
		public string Path {
			get { return file_.pc_path; }
			set { file_.pc_path = value; }
		}

		/// <summary>
		/// ダウンロード先を取得または設定します。
		/// </summary>
		public string DBFileName {
			get { return file_.ht_filename; }
			set { file_.ht_filename = value; }
		}

		#endregion

		#region IResponse メンバ

		int IResponse.GetStructSize() {
			return Marshal.SizeOf(file_);
		}

		IntPtr IResponse.GetStructPointer() {
			IntPtr ip = Marshal.AllocHGlobal(((IResponse)this).GetStructSize());
			Marshal.StructureToPtr(file_, ip, false);

			return ip;
		}

		#endregion
	}
}
