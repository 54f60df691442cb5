/*
 * Builds the DB reply that ReqHandlerProxy.SendResponse sends. GetStruct puts the sequence number
 * in result, the record built by the inherited MakeRCL in rcl, and the handler's Result in ret.
 * After sending, the caller calls Free on the struct to release the record data. The IResponse
 * path copies the same struct into fresh unmanaged memory.
 */
using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal partial struct RES_DB_DATA {
		public int result;
		public HRCL_RECORD rcl;
		/// <summary>
		/// 処理結果(件数、エラーは負の値)
		/// </summary>
		public int ret;

		/// <summary>
		/// GetStruct が確保したレコードを解放します。
		/// </summary>
		internal void Free() {
			rcl.data.Free();
		}
	}
	
	/// <summary>
	/// DB Access レスポンスの内容
	/// サーバーからクライアントへ送付するデータ構造体です。
	/// </summary>
	public class BTResponseDB2 : BTHRCLRecord, IResponse {
		#region フィールド

		private int sequenceNumber_;

		private int result_;

		#endregion

		#region 初期化

		/// <summary>
		/// BTResponse クラスの新しいインスタンスを初期化します。
		/// </summary>
		/// <param name="reqNum">リクエスト番号</param>
		internal BTResponseDB2(int reqNum) : base() {
			sequenceNumber_ = reqNum;
		}

		#endregion

		#region プロパティ

		/// <summary>
		/// シーケンス番号を取得または設定します。
		/// </summary>
		public int SequenceNumber { get { return sequenceNumber_; } }

		/// <summary>
		/// 処理結果を取得または設定します。
		/// </summary>
		public int Result {
			get { return result_; }
			set { result_ = value; }
		}

		#endregion

		#region メソッド

		internal RES_DB_DATA GetStruct() {
			RES_DB_DATA response;

			// The native result field carries the sequence number, not the outcome; the outcome
			// travels in ret.
			response.result = sequenceNumber_;
			response.rcl = MakeRCL();
			response.ret = result_;

			return response;
		}

		#endregion

		#region IResponse メンバ

		int IResponse.GetStructSize() {
			// Uses the struct type's size, so no record needs to be built just to measure it.
			return Marshal.SizeOf(typeof(RES_DB_DATA));
		}

		IntPtr IResponse.GetStructPointer() {
			RES_DB_DATA tmp = this.GetStruct();

			IntPtr ip = Marshal.AllocHGlobal(((IResponse)this).GetStructSize());
			Marshal.StructureToPtr(tmp, ip, false);

			return ip;
		}

		#endregion
	}
}
