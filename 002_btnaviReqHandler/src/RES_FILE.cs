/*
 * Holds a file-access reply and converts it into the RES_FILE_ACCESS struct that
 * ReqHandlerProxy.SendResponse sends. Data and DataBinary are two views of one array, and setting
 * either keeps data_.length equal to the array length, or 0 for null. GetStruct puts the sequence
 * number in result and the handler's outcome in ret, along with pos and size. SendResponse calls
 * Free on that struct after sending.
 */
using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal partial struct RES_FILE_ACCESS {
		public int result;
		public VARIABLE_DATA data;
		/// <summary>
		/// 処理結果、処理後のポジション、読み書きしたサイズ
		/// </summary>
		public int ret;
		public int pos;
		public int size;

		/// <summary>
		/// 送信したファイルの内容を解放します。
		/// </summary>
		internal void Free() {
			data.Free();
		}
	}

	/// <summary>
	/// File Access に対する返却情報を保持するデータ構造体です。
	/// </summary>
	public class BTResponseFile2 : IResponse {
		#region フィールド

		private int sequenceNumber_;

		/// <summary>
		/// Starts with no bytes and length 0, so a reply whose Data is never set sends zero data.
		/// </summary>
		private VARIABLE_DATA data_ = new VARIABLE_DATA(0, null);

		private int result_;

		private int pos_;

		private int size_;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		/// <param name="reqNum">リクエスト番号</param>
		internal BTResponseFile2(int reqNum) {
			sequenceNumber_ = reqNum;
		}

		#endregion

		#region プロパティ

		/// <summary>
		/// シーケンス番号を取得または設定します。
		/// </summary>
		public int SequenceNumber { get { return sequenceNumber_; } }

		/// <summary>
		/// ファイルの内容を取得または設定します。
		/// </summary>
		public sbyte[] Data {
			get {
				return (data_ != null) ? data_.receipt : null;
			}
			set {
				data_.receipt = value;
				// Keeps the length consistent with the array; for example, a 512-byte array gives
				// length 512.
				data_.length = ( value != null ) ? value.Length : 0;
			}
		}

		/// <summary>
		/// ファイルの内容をバイト配列で取得または設定します(Data と同じ内容)。
		/// </summary>
		public byte[] DataBinary {
			// Reinterprets the same array through an Array cast, so a change made through either
			// property is seen by the other.
			get { return (byte[])(Array)Data; }
			set { Data = (sbyte[])(Array)value; }
		}

		/// <summary>
		/// 処理結果を取得または設定します。
		/// </summary>
		public int Result {
			get { return result_; }
			set { result_ = value; }
		}

		/// <summary>
		/// 処理後のポジションを取得または設定します。
		/// </summary>
		public int Pos {
			get { return pos_; }
			set { pos_ = value; }
		}

		/// <summary>
		/// 読み書きしたサイズを取得または設定します。
		/// </summary>
		public int Size {
			get { return size_; }
			set { size_ = value; }
		}

		#endregion

		#region メソッド

		internal RES_FILE_ACCESS GetStruct() {
			RES_FILE_ACCESS			response;

			response.result = sequenceNumber_;
			response.data = data_;
			response.ret = result_;
			response.pos = pos_;
			response.size = size_;

			return response;
		}

		#endregion

		#region IResponse メンバ

		int IResponse.GetStructSize() {
			// Measured on a freshly built struct, the same kind that GetStructPointer marshals.
			return Marshal.SizeOf(GetStruct());
		}

		IntPtr IResponse.GetStructPointer() {
			RES_FILE_ACCESS tmp = this.GetStruct();

			IntPtr ip = Marshal.AllocHGlobal(((IResponse)this).GetStructSize());
			Marshal.StructureToPtr(tmp, ip, false);

			return ip;
		}

		#endregion
	}
}
