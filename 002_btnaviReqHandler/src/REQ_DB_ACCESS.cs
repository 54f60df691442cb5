/*
 * Wraps one native DB-access request so handlers can read it. The constructor copies the
 * marshalled struct and immediately copies the SQL text, the key and new-value records and three
 * options into managed objects. KeyData and NewData decode the raw key and new-value records into
 * DataTables on first use and cache them, and Dispose releases those tables. GetReceipt parses a
 * packed sequence of entries; each entry is UTF-16 index text, then a type byte, then a value
 * whose width depends on the type. Parsing stops at the first incomplete entry.
 */
using System;
using System.Data;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	/// <summary>
	/// ReqId : 1 - 11 (DB Access)
	/// </summary>
	internal struct REQ_DB_ACCESS {
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=63*2+1)]
		public string		database;

		/// <summary>
		/// Pads the 127-byte database name to 128 bytes, so table starts where the native struct
		/// expects it.
		/// </summary>
		private byte		dmy1;

		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=63*2+1)]
		public string		table;

		private byte		dmy2;

		public VARIABLE_DATA sql;

		public HRCL_RECORD	keydata;

		public HRCL_RECORD	newdata;

		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=16*2+4)]
		public string		ht_filename;

		public VARIABLE_DATA option0;
		public VARIABLE_DATA option1;
		public VARIABLE_DATA option2;
	}

	/// <summary>
	/// DB Access 情報を保持するデータ構造体です。
	/// </summary>
	public class BTRequestDB2 : IRequest, IDisposable {
		#region フィールド

		private int seqno_;

		private ushort reqId_;

		private string ipAddress_;

		private REQ_DB_ACCESS reqdb_;

		/// <summary>
		/// Null until KeyData is first read. After that it holds the decoded key rows until
		/// Dispose.
		/// </summary>
		private DataTable receipt_ = null;

		/// <summary>
		/// Null until NewData is first read. After that it holds the decoded new-value rows.
		/// </summary>
		private DataTable newReceipt_ = null;

		private VariableData sql_;

		private BTDBRecords2 keyValues_;

		private BTDBRecords2 newValues_;

		private VariableData[] options_;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		internal BTRequestDB2(int seqno, ushort reqId, ref REQ_DB_ACCESS reqdb, string ip) {
			seqno_ = seqno;
			reqId_ = reqId;
			reqdb_ = reqdb;
			ipAddress_ = ip;
			// 可変長データは共有バッファを指すので、次の要求で上書きされる前に複写します。
			sql_ = new VariableData(reqdb.sql);
			keyValues_ = new BTDBRecords2(reqdb.keydata);
			newValues_ = new BTDBRecords2(reqdb.newdata);
			options_ = VariableData.Options(reqdb.option0, reqdb.option1, reqdb.option2);
		}

		/// <summary>
		/// デストラクタです。
		/// </summary>
		~BTRequestDB2() {
			Dispose(false);
		}

		/// <summary>
		/// このオブジェクトが使用していたすべてのリソースを解放します。
		/// </summary>
		public void Dispose() {
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// このオブジェクトが使用していたリソースを解放します。
		/// </summary>
		/// <param name="disposing">マネージ／アンマネージ どちらのオブジェクトを解放するかのフラグ</param>
		protected virtual void Dispose(bool disposing) {
			// When called from the finalizer (false), the DataTables are left alone because they
			// are managed objects the collector handles itself.
			if( disposing ) {
				if( receipt_ != null ) {
					receipt_.Dispose();
				}
				if( newReceipt_ != null ) {
					newReceipt_.Dispose();
				}
			}
		}
		#endregion

		#region プロパティ

		/// <summary>
		/// IP アドレスを取得または設定します。
		/// </summary>
		public string IPAddress { get { return ipAddress_; } }

		/// <summary>
		/// シーケンス番号を取得または設定します。
		/// </summary>
		public int SequenceNumber { get { return seqno_; } }

		/// <summary>
		/// リクエストの種類を取得または設定します。
		/// </summary>
		public RequestID RequestID { get { return (RequestID)reqId_; } }

		/// <summary>
		/// SQL を取得します。
		/// </summary>
		public VariableData SQL { get { return sql_; } }

		/// <summary>
		/// テーブル名を取得します。
		/// </summary>
		public string TableName { get { return reqdb_.table; } }

		/// <summary>
		/// キー(条件)の項目を取得します。
		/// </summary>
		public BTDBRecords2 KeyValues { get { return keyValues_; } }

		/// <summary>
		/// 挿入/変更する項目(SELECT では取り出す項目)を取得します。
		/// </summary>
		public BTDBRecords2 NewValues { get { return newValues_; } }

		/// <summary>
		/// SELECT を実行する場合のキー＆Where指定データ(Condition)へのアクセスを提供します。
		/// </summary>
		public Variables KeyData {
			get {
				if( receipt_ == null ) {
					// Decoded once per instance; every later read wraps the same table in a new
					// Variables.
					receipt_ = this.GetReceipt(reqdb_.keydata);
				}
				return new Variables(receipt_);
			}
		}

		/// <summary>
		/// INSERT/UPDATE を実行する場合の挿入/変更データへのアクセスを提供します。
		/// </summary>
		public Variables NewData {
			get {
				if( newReceipt_ == null ) {
					newReceipt_ = this.GetReceipt(reqdb_.newdata);
				}
				return new Variables(newReceipt_);
			}
		}

		#endregion

		#region メソッド

		/// <summary>
		/// オプション(0～2)を文字列で取得します。
		/// </summary>
		public string Option(int index) {
			return options_[index];
		}

		/// <summary>
		/// Produces one row per complete entry. The index column holds the parsed index,
		/// field_number and storage hold the two masked parts of the type byte, and value holds the
		/// decoded value.
		/// </summary>
		private DataTable GetReceipt(HRCL_RECORD rcl) {
			int i=0, j;
			object res=null;
			DataTable retVal = new DataTable();
			DataRow dr;

			retVal.Columns.Add(new DataColumn("index",			typeof(System.Single)));
			retVal.Columns.Add(new DataColumn("field_number",	typeof(System.UInt16)));
			retVal.Columns.Add(new DataColumn("storage",		typeof(System.UInt16)));
			retVal.Columns.Add(new DataColumn("value",			typeof(System.Object)));

			// The limit is the smaller of the declared length and the real array length, so a
			// too-large length cannot read past the array. A null receipt gives an empty table.
			int limit = (rcl.data.receipt == null) ? 0 : Math.Min(rcl.data.length, rcl.data.receipt.Length);

			while( i < limit ) {
				dr = retVal.NewRow();
			
				System.Byte ch = (System.Byte)rcl.data.receipt[i];
				// Scans two bytes at a time until a pair ORs to zero. Example: bytes 31 00 00 00 T
				// give j = 4, so the text is the 2 bytes "1" and the type byte T is at i+4.
				for( j=0; ch != '\0'; j+=2 ) {
					if( i+j+1 >= limit ) {
						return retVal;
					}
					ch = (System.Byte)(rcl.data.receipt[i+j] | rcl.data.receipt[i+j+1]);
				}

				// j < 2 means the index text was empty; i+j >= limit means there is no type byte.
				// In both cases decoding stops.
				if( j < 2 || i+j >= limit ) {
					return retVal;
				}
			
				System.String str = System.Text.Encoding.Unicode.GetString((System.Byte[])(Array)rcl.data.receipt, i, j-2);
				ch = (System.Byte)rcl.data.receipt[i+j];

				// Advances past the text, its terminator, the type byte and one more byte; in the
				// example above, the value starts at i+6.
				i += j+2;

				if( str != null ) {
					// Single.Parse uses the current culture, and non-numeric index text throws
					// FormatException out of KeyData or NewData.
					dr[0] = System.Single.Parse(str);
				}
				else
				{
					dr[0] = 0;
				}

				// The whole type byte is compared with the DataType values. An unmatched byte
				// consumes no value bytes.
				switch( ch ) {
				case (byte)DataType.STRING:
				{
					if( i+2*4 > limit ) {
						return retVal;
					}
					// The first 8 bytes (4 UTF-16 characters) are skipped; the text decoded here
					// is replaced below.
					res = System.Text.Encoding.Unicode.GetString((System.Byte[])(Array)rcl.data.receipt, i, 2*4);
					i += 8;

					if( i >= limit ) {
						return retVal;
					}
					System.Byte ch2 = (System.Byte)rcl.data.receipt[i];
					// Same pair scan as the index. For bytes 41 00 42 00 00 00, j = 6, the text is
					// "AB" (4 bytes), and i moves past the terminator.
					for( j=0; ch2 != '\0'; j+=2 ) {
						if( i+j+1 >= limit ) {
							return retVal;
						}
						ch2 = (System.Byte)(rcl.data.receipt[i+j] | rcl.data.receipt[i+j+1]);
					}

					if( j < 2 ) {
						return retVal;
					}
			
					res = System.Text.Encoding.Unicode.GetString((System.Byte[])(Array)rcl.data.receipt, i, j-2);
					i += j;
				}
				break;
				case (byte)DataType.TIME:
					if( i+4 > limit ) {
						return retVal;
					}
					// TIME, DATE and INT are each read as a 4-byte Int32 in machine byte order.
					res = BitConverter.ToInt32((Byte[])(Array)rcl.data.receipt, i);
					i += 4;
					break;
				case (byte)DataType.DATE:
					if( i+4 > limit ) {
						return retVal;
					}
					res = BitConverter.ToInt32((Byte[])(Array)rcl.data.receipt, i);
					i += 4;
					break;
				case (byte)DataType.INT:
					if( i+4 > limit ) {
						return retVal;
					}
					res = BitConverter.ToInt32((Byte[])(Array)rcl.data.receipt, i);
					i += 4;
					break;
				case (byte)DataType.INTWORD:
					if( i+2 > limit ) {
						return retVal;
					}
					// A 2-byte unsigned value, widened to Int32 so that all integer kinds share
					// one type.
					res = (Int32)BitConverter.ToUInt16((Byte[])(Array)rcl.data.receipt, i);
					i += 2;
					break;
				case (byte)DataType.FLOAT:
					if( i+4 > limit ) {
						return retVal;
					}
					res = BitConverter.ToSingle((Byte[])(Array)rcl.data.receipt, i);
					i += 4;
					break;
				default:
					break;
				}

				// The two masks split the single type byte into field-type bits and storage bits.
				dr[1] = ch&(byte)FieldID.FIELD_TYPE;
				dr[2] = ch&(byte)FieldID.STORAGE;
				dr[3] = res;
				retVal.Rows.Add(dr);
			}

			return retVal;
		}

		#endregion
	}
}
