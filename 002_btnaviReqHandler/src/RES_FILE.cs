using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal partial struct RES_FILE_ACCESS {
		/// <summary>
		/// The result field carries the sequence number. data holds the file content returned to
		/// the terminal.
		/// </summary>
		public int result;
		public VARIABLE_DATA data;
	}

	/// <summary>
	/// File Access に対する返却情報を保持するデータ構造体です。
	/// </summary>
	public class BTResponseFile2 : IResponse {
		#region フィールド

		private int sequenceNumber_;

		private VARIABLE_DATA data_ = null;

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
			// Length always follows the array, and null gives 0.
			set {
				data_.receipt = value;
				data_.length = ( value != null ) ? value.Length : 0;
			}
		}

		#endregion

		#region メソッド

		/// <summary>
		/// data_ is copied into the struct as it is at this call, so any later change to Data is
		/// not sent.
		/// </summary>
		internal RES_FILE_ACCESS GetStruct() {
			RES_FILE_ACCESS			response;

			response.result = sequenceNumber_;
			response.data = data_;

			return response;
		}

		#endregion

		#region IResponse メンバ

		int IResponse.GetStructSize() {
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
