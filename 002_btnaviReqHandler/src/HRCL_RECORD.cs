/*
 * Converts between a record's packed array of HRCL_FIELD structs and a managed list of BTHRCLField
 * items. Requests are unpacked one struct size at a time, and responses are packed by copying each
 * field's native struct into one buffer wrapped in VARIABLE_DATA.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	/// <summary>
	/// 項目(HRCL_FIELD)の並びを持つレコードです。data は HRCL_FIELD の配列で、length はそのバイト数です。
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal struct HRCL_RECORD {
		public VARIABLE_DATA data;
	}

	/// <summary>
	/// レコードの項目(BTHRCLField)の並びです。
	/// </summary>
	public class BTDBRecords2 {
		private List<BTHRCLField> fields_ = new List<BTHRCLField>();

		public BTDBRecords2() { }

		/// <summary>
		/// 要求のレコードから項目を複写します。
		/// </summary>
		internal BTDBRecords2(HRCL_RECORD rcl) {
			sbyte[] raw = ( rcl.data != null ) ? rcl.data.receipt : null;
			if( raw == null ) {
				return;
			}
			int size = Marshal.SizeOf(typeof(HRCL_FIELD));
			GCHandle h = GCHandle.Alloc(raw, GCHandleType.Pinned);
			try {
				// Only whole structs are read: for struct size S and 2S+3 bytes, two fields are
				// read and the three trailing bytes are ignored.
				for( int off = 0; off + size <= raw.Length; off += size ) {
					HRCL_FIELD f = (HRCL_FIELD)Marshal.PtrToStructure(h.AddrOfPinnedObject() + off, typeof(HRCL_FIELD));
					BTHRCLField field = new BTHRCLField();
					field.Index = f.index;
					field.Operation = (ArithmeticOperation)f.operation;
					field.Receipt = f.data.receipt;
					fields_.Add(field);
				}
			}
			finally {
				h.Free();
			}
		}

		/// <summary>
		/// 項目数を取得または設定します。増やした項目は空の値です。
		/// </summary>
		public int Count {
			get { return fields_.Count; }
			// Growing appends empty fields and shrinking drops the last ones, so setting 1 on
			// three fields removes indexes 1 and 2.
			set {
				while( fields_.Count < value ) {
					fields_.Add(new BTHRCLField());
				}
				if( fields_.Count > value ) {
					fields_.RemoveRange(value, fields_.Count - value);
				}
			}
		}

		public BTHRCLField this[int index] {
			get { return fields_[index]; }
		}
	}

	/// <summary>
	/// 項目の並びを HRCL_RECORD にする応答の基底クラスです。
	/// </summary>
	public class BTHRCLRecord {
		private BTDBRecords2 resultValues_ = new BTDBRecords2();

		/// <summary>
		/// 応答するレコードの項目です。
		/// </summary>
		public BTDBRecords2 ResultValues { get { return resultValues_; } }

		/// <summary>
		/// 項目を HRCL_FIELD の配列に並べたレコードを作ります。配列は RES_DB_DATA.Free で解放します。
		/// </summary>
		internal HRCL_RECORD MakeRCL() {
			HRCL_RECORD rcl;
			int size = Marshal.SizeOf(typeof(HRCL_FIELD));
			byte[] buf = new byte[size * resultValues_.Count];

			for( int i = 0; i < resultValues_.Count; i++ ) {
				IntPtr p = ((IResponse)resultValues_[i]).GetStructPointer();
				Marshal.Copy(p, buf, i * size, size);
				// Each field's native struct is freed right after its bytes are copied.
				Marshal.FreeHGlobal(p);
			}
			// With no fields the buffer is empty, and receipt then yields length 0 with a non-zero
			// pointer.
			rcl.data = new VARIABLE_DATA(buf.Length, (sbyte[])(Array)buf);

			return rcl;
		}
	}
}
