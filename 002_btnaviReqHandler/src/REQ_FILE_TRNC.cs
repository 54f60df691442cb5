using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	/// <summary>
	/// Must match the native layout for requests 0x1E and 0x1F: one file description plus three
	/// option blocks.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	/// <summary>
	/// ReqId : 30,31
	/// </summary>
	internal struct REQ_FILE_TRNC {
		public HRCL_A_FILE att_file;

		public VARIABLE_DATA option0;
		public VARIABLE_DATA option1;
		public VARIABLE_DATA option2;
	}
	
	/// <summary>
	/// File Access 情報を保持するデータ構造体です。
	/// </summary>
	public class BTRequestFileTransfer2 : IRequest, IDisposable {
		#region フィールド

		private int seqno_;

		private ushort reqId_;

		private string ipAddress_;

		/// <summary>
		/// A copy of the request taken at construction. Later changes to the shared buffer do not
		/// affect it.
		/// </summary>
		private REQ_FILE_TRNC req_;

		private VariableData[] options_;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		internal BTRequestFileTransfer2(int seqno, ushort reqId, ref REQ_FILE_TRNC req, string ip) {
			seqno_ = seqno;
			reqId_ = reqId;
			req_ = req;
			ipAddress_ = ip;
			options_ = VariableData.Options(req.option0, req.option1, req.option2);
		}

		/// <summary>
		/// デストラクタです。
		/// </summary>
		~BTRequestFileTransfer2() {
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

		/// <summary>
		/// ディレクトリパスを取得または設定します。
		/// </summary>
		public string Directory { get { return req_.att_file.pc_path; } }

		/// <summary>
		/// ファイル名を取得または設定します。
		/// </summary>
		public string Filename { get { return req_.att_file.pc_filename; } }

		/// <summary>
		/// ２次ファイル名を取得または設定します。
		/// </summary>
		public string DB_Filename { get { return req_.att_file.ht_filename; } }

		#endregion

		/// <summary>
		/// オプション(0～2)を文字列で取得します。
		/// </summary>
		public string Option(int index) {
			return options_[index];
		}
	}
}
