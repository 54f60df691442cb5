using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	/// <summary>
	/// 4-byte packing. The 3-byte dmy array pads attach so that a_file starts aligned.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal struct REQ_USER {
		/// <summary>
		/// パケットの内容	0x00: 通知先情報
		///					0x01: 登録状態確認します
		///					0x02: テストしたい
		///					0x03: プロダクト確認したい
		///					0x04: 登録試験
		/// </summary>
		public uint type;
		/// <summary>
		/// 常駐兼ドライバのフラグ(1 常駐)
		/// </summary>
		public byte attach;
		/// <summary>
		/// SizeConst must remain 3 to keep a_file at offset 8.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValArray, SizeConst=3)]
		private byte[] dmy;
		public HRCL_A_FILE a_file;

		public VARIABLE_DATA option0;
		public VARIABLE_DATA option1;
		public VARIABLE_DATA option2;
	}

	/// <summary>
	/// ユーザ情報を保持するデータ構造体です。
	/// </summary>
	public class BTRequestUser2 : IRequest, IDisposable {
		#region フィールド

		private int seqno_;

		private ushort reqId_;

		private string ipAddress_;

		private REQ_USER req_;

		private VariableData[] options_;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		internal BTRequestUser2(int seqno, ushort reqId, ref REQ_USER req, string ip) {
			seqno_ = seqno;
			reqId_ = reqId;
			req_ = req;
			ipAddress_ = ip;
			options_ = VariableData.Options(req.option0, req.option1, req.option2);
		}

		/// <summary>
		/// デストラクタです。
		/// </summary>
		~BTRequestUser2() {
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
			if( disposing ) {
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

		public uint Type { get { return req_.type; } }

		public byte Attach { get { return req_.attach; } }

		public string Path { get { return req_.a_file.pc_path; } }

		public string FileName { get { return req_.a_file.pc_filename; } }

		public string HtFileName { get { return req_.a_file.ht_filename; } }

		#endregion

		/// <summary>
		/// オプション(0～2)を文字列で取得します。
		/// </summary>
		public string Option(int index) {
			return options_[index];
		}
	}
}
