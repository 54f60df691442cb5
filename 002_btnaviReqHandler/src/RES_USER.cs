/*
 * Holds the reply to a user request (ID 0x28). GetStruct puts the sequence number in result and
 * ProcID in procId. The struct owns no unmanaged memory, so its Free is empty.
 */
using System;
using System.Runtime.InteropServices;

namespace btnaviReqHandler {
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	internal partial struct RES_USER {
		public int result;
		public byte procId;

		/// <summary>
		/// 確保したメモリはありません。
		/// </summary>
		internal void Free() { }
	}

	/// <summary>
	/// ユーザ情報に対する応答内容を保持するデータ構造体です。
	/// </summary>
	public class BTResponseUser2 : IResponse {
		#region フィールド

		private int sequenceNumber_;

		/// <summary>
		/// Sent as 0 unless the handler sets ProcID.
		/// </summary>
		private byte procId_ = 0;

		#endregion

		#region 初期化

		/// <summary>
		/// このクラスの新しいインスタンスを初期化します。
		/// </summary>
		/// <param name="reqNum">リクエスト番号</param>
		internal BTResponseUser2(int reqNum) {
			sequenceNumber_ = reqNum;
		}

		#endregion

		#region プロパティ

		/// <summary>
		/// シーケンス番号を取得または設定します。
		/// </summary>
		public int SequenceNumber { get { return sequenceNumber_; } }

		/// <summary>
		/// プロダクト識別子を取得または設定します。
		/// </summary>
		public byte ProcID {
			get { return procId_; }
			set { procId_ = value; }
		}

		#endregion

		#region メソッド

		internal RES_USER GetStruct() {
			RES_USER		response;

			response.result = sequenceNumber_;
			response.procId = procId_;

			return response;
		}

		#endregion

		#region IResponse メンバ

		int IResponse.GetStructSize() {
			// With Pack=4, the byte after the int is padded, so this measures 8 bytes.
			return Marshal.SizeOf(GetStruct());
		}

		IntPtr IResponse.GetStructPointer() {
			RES_USER tmp = this.GetStruct();

			IntPtr ip = Marshal.AllocHGlobal(((IResponse)this).GetStructSize());
			Marshal.StructureToPtr(tmp, ip, false);

			return ip;
		}

		#endregion
	}
}
