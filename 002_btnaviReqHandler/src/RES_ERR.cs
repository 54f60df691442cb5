using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	/// <summary>
	/// Only the type field is reported, and only when the sequence number matches.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	/// <summary>
	/// btnavi/req からタイムアウト(error)を通知したい場合に、
	/// 通知するのに使用する構造体
	/// </summary>
	internal struct RES_ERR {
		/// <summary>
		/// リクエストID
		/// </summary>
		public int req_ID;
		/// <summary>
		/// エラー内容
		/// </summary>
		public int type;
		/// <summary>
		/// 失敗場所
		/// </summary>
		public int place;
	}
}
