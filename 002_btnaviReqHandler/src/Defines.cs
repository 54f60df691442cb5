using System;

namespace btnaviReqHandler {
	/// <summary>
	/// レコードの項目値の型です。
	/// </summary>
	public enum DataType : byte {
		STRING	= 0x01,
		TIME	= 0x02,
		DATE	= 0x03,
		INT		= 0x04,
		INTWORD	= 0x05,
		FLOAT	= 0x06,
	};

	/// <summary>
	/// 型バイトを項目の型と格納形式に分けるマスクです。
	/// </summary>
	public enum FieldID : byte {
		FIELD_TYPE	= 0x0F,
		STORAGE		= 0xF0,
	};

	/// <summary>
	/// 項目の評価操作です。
	/// </summary>
	public enum ArithmeticOperation : byte {
		SET			= 0,	// 直接設定
		ADD			= 7,	// 加算
		SUBTRACT	= 9,	// 減算
	};

	/// <summary>
	/// ファイル書き込みのモードです。
	/// </summary>
	public enum UpDown_ModeCode : byte {
		WriteFilePosKeep	= 0x02,	// 書き込み(指定位置から)
		WriteFileAdd		= 0x08,	// 追加
		WriteFileCreated	= 0x10,	// 上書き(新規作成)
	};

	/// <summary>
	/// 端末からの応答通知のコードです。RequestID と重ならない値です。
	/// </summary>
	public enum RES_RESULT {
		REQID_RESULT_PAIR	= 0x64,
		REQID_ERR			= 0x65,
		REQID_CANCEL		= 0x66,
		REQID_ERR_RECOVER	= 0x67,
	};

	/// <summary>
	/// リクエストハンドラの起動・終了通知のコードです。RequestID と重ならない値です。
	/// </summary>
	public enum SYSTEM_DEFINE {
		SYSTEM_INIT_SUCCEEDED	= 0xC8,
		SYSTEM_INIT_FAILED		= 0xC9,
		SYSTEM_QUIT_SUCCEED		= 0xCA,
	};

	/// <summary>
	/// 各リクエストに共通するアクセスを提供します。
	/// </summary>
	public interface IRequest {
		/// <summary>
		/// オプション(0～2)を文字列で取得します。
		/// </summary>
		string Option(int index);
	}

	/// <summary>
	/// ネイティブ構造体へ変換できる応答です。
	/// </summary>
	public interface IResponse {
		int GetStructSize();
		IntPtr GetStructPointer();
	}
}
