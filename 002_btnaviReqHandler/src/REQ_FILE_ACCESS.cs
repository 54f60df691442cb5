using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	/// <summary>
	/// 4-byte packing. dmy3 pads mode so that size, and after it data, start on their boundaries.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	/// <summary>
	/// ReqId: 20 - 21
	/// </summary>
	internal struct REQ_FILE_ACCESS {
		/// <summary>
		/// ディレクトリパス
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=63*2+1)]
		public string		pc_path;
		private byte		dmy1;
		/// <summary>
		/// ファイル名
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=63*2+1)]
		public string		pc_filename;
		private byte		dmy2;
		/// <summary>
		/// R/Wポジション
		/// </summary>
		public int			pos;
		/// <summary>
		/// mode 0x10 : 上書きモード
		/// mode 0x08 : 追加モード
		/// mode 0x04 : テキスト
		/// mode 0x02 : 書き込み
		/// mode 0x01 : 読み込み
		/// </summary>
		public byte			mode;
		private byte		dmy3;
		/// <summary>
		/// mode 0x02(書込み)の場合のデータサイズ
		/// </summary>
		public short		size;
		/// <summary>
		/// mode 0x02(書込み)の場合の書き込みデータ
		/// </summary>
		public VARIABLE_DATA data;

		public VARIABLE_DATA option0;
		public VARIABLE_DATA option1;
		public VARIABLE_DATA option2;
	}

	/// <summary>
	/// File Access 情報を保持するデータ構造体です。
	/// </summary>
	public class BTRequestFile2 : IRequest, IDisposable {
		#region フィールド

		private int seqno_;

		private ushort reqId_;

		private string ipAddress_;

		private REQ_FILE_ACCESS reqf_;

		private byte[] data_;

		private VariableData[] options_;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		/// <param name="seqno"> シーケンス番号</param>
		/// <param name="reqId">リクエストの種類</param>
		/// <param name="reqf">ファイル情報</param>
		/// <param name="ip">IP アドレス</param>
		internal BTRequestFile2(int seqno, ushort reqId, ref REQ_FILE_ACCESS reqf, string ip) {
			seqno_ = seqno;
			reqId_ = reqId;
			reqf_ = reqf;
			ipAddress_ = ip;
			// 可変長データは共有バッファを指すので、次の要求で上書きされる前に複写します。
			sbyte[] data = ( reqf.data != null ) ? reqf.data.receipt : null;
			data_ = ( data != null ) ? (byte[])(Array)data : new byte[0];
			options_ = VariableData.Options(reqf.option0, reqf.option1, reqf.option2);
		}

		/// <summary>
		/// デストラクタです。
		/// </summary>
		~BTRequestFile2() {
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
		public string Directory { get { return reqf_.pc_path; } }

		/// <summary>
		/// ファイル名を取得または設定します。
		/// </summary>
		public string Filename { get { return reqf_.pc_filename; } }

		/// <summary>
		/// ポジションを取得または設定します。
		/// </summary>
		public int Position { get { return reqf_.pos; } }

		/// <summary>
		/// 読み込む/書き込むデータサイズを取得します。
		/// </summary>
		public int Size { get { return reqf_.size; } }

		/// <summary>
		/// モードを取得します。
		/// </summary>
		public UpDown_ModeCode Mode { get { return (UpDown_ModeCode)reqf_.mode; } }

		/// <summary>
		/// 書き込みデータを取得します。
		/// </summary>
		public byte[] Databinary { get { return data_; } }

		#endregion

		/// <summary>
		/// オプション(0～2)を文字列で取得します。
		/// </summary>
		public string Option(int index) {
			return options_[index];
		}
	}
}
