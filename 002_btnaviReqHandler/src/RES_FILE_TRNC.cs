/*
 * Holds the reply to a file transfer request (IDs 0x1E and 0x1F). GetStruct puts the sequence
 * number in result and Size in size. The struct owns no unmanaged memory, so the Free that
 * SendResponse calls after sending does nothing.
 */
using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal partial struct RES_FILE_TRNC {
		public int result;
		public int size;

		/// <summary>
		/// 確保したメモリはありません。
		/// </summary>
		internal void Free() { }
	}

	/// <summary>
	/// File 送付に対する応答内容を保持するデータ構造体です。
	/// </summary>
	public class BTResponseFileTransfer2 : IResponse {
		#region フィールド

		private int sequenceNumber_;

		/// <summary>
		/// Stays 0 unless the handler sets Size.
		/// </summary>
		private int size_ = 0;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		/// <param name="reqNum">リクエスト番号</param>
		internal BTResponseFileTransfer2(int reqNum) {
			sequenceNumber_ = reqNum;
		}

		#endregion

		#region プロパティ

		/// <summary>
		/// シーケンス番号を取得または設定します。
		/// </summary>
		public int SequenceNumber { get { return sequenceNumber_; } }

		/// <summary>
		/// データ件数を取得または設定します。
		/// </summary>
		public int Size {
			get { return size_; }
			set { size_ = value; }
		}

		#endregion

		#region メソッド

		internal RES_FILE_TRNC GetStruct() {
			RES_FILE_TRNC response;

			response.result = sequenceNumber_;
			response.size = size_;

			return response;
		}

		#endregion

		#region IResponse メンバ

		int IResponse.GetStructSize() {
			// Two ints with 4-byte packing, so this returns 8.
			return Marshal.SizeOf(GetStruct());
		}

		IntPtr IResponse.GetStructPointer() {
			RES_FILE_TRNC tmp = this.GetStruct();

			IntPtr ip = Marshal.AllocHGlobal(((IResponse)this).GetStructSize());
			Marshal.StructureToPtr(tmp, ip, false);

			return ip;
		}

		#endregion
	}
}
