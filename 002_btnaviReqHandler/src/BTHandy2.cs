using System;

namespace btnaviReqHandler {
	/// <summary>
	/// 端末(ハンディ)から届いた1件の要求と、その応答を保持します。
	/// </summary>
	public class BTHandy2 {
		#region フィールド

		private int index_;

		private string ip_;

		private RequestID requestID_;

		private uint seq_;

		internal IRequest request_;

		internal IResponse response_;

		#endregion

		#region 初期化

		internal BTHandy2(int index, string ip, RequestID requestID, uint seq) {
			index_ = index;
			ip_ = ip;
			requestID_ = requestID;
			seq_ = seq;
		}

		#endregion

		#region プロパティ

		/// <summary>
		/// リクエストの種類を取得します。
		/// </summary>
		public RequestID RequestID { get { return requestID_; } }

		/// <summary>
		/// 要求の内容を取得します。
		/// </summary>
		public IRequest Request { get { return request_; } }

		/// <summary>
		/// 応答を取得します(BTResponseDB2 などの要求に応じた型)。
		/// </summary>
		public object Response { get { return response_; } }

		/// <summary>
		/// 端末の IP アドレスを取得します。
		/// </summary>
		public string Ip { get { return ip_; } }

		/// <summary>
		/// シーケンス番号を取得します。
		/// </summary>
		public uint SeqNo { get { return seq_; } }

		#endregion

		#region メソッド

		/// <summary>
		/// この要求が端末の現在の要求であれば true を返します(キャンセル後や次の要求の後は false)。
		/// </summary>
		public bool IsValid() {
			return ReqHandlerProxy.GetSeq(index_) == seq_;
		}

		/// <summary>
		/// 応答を端末に送信します。
		/// </summary>
		public int SendResponse() {
			return ReqHandlerProxy.SendResponse(index_, (int)seq_, response_);
		}

		#endregion
	}
}
