/*
 * Event data classes that carry what ReqHandlerProxy.OnMessage decodes from a native notification
 * to the RequestArrival, Result, Cancel and SystemEvent subscribers; each is read-only after
 * construction.
 */
using System;

namespace btnaviReqHandler {
	/// <summary>
	/// RequestArrival イベントのデータです。Handy が null のときは応答できない(キャンセル済みの)要求です。
	/// </summary>
	public class BTRemoteAccessRequestEventArgs : EventArgs {
		private string ip_;
		private BTHandy2 handy_;
		/// <summary>
		/// The sequence number from the notification's lParam, which is set even when Handy is
		/// null.
		/// </summary>
		private uint seq_;

		public BTRemoteAccessRequestEventArgs(string ip, BTHandy2 handy, uint seq) {
			ip_ = ip;
			handy_ = handy;
			seq_ = seq;
		}

		public string Ip { get { return ip_; } }
		public BTHandy2 Handy { get { return handy_; } }
		public uint SeqNo { get { return seq_; } }
	}

	/// <summary>
	/// Result イベントのデータです。
	/// </summary>
	public class BTRemoteAccessResultEventArgs : EventArgs {
		private string ip_;
		/// <summary>
		/// Text built in OnMessage: "response reached", "error recovered", "error(3)" when the
		/// error detail was read, or "error(seq=n)" when the stored sequence number differs.
		/// </summary>
		private string result_;
		private uint seq_;

		public BTRemoteAccessResultEventArgs(string ip, string result, uint seq) {
			ip_ = ip;
			result_ = result;
			seq_ = seq;
		}

		public string Ip { get { return ip_; } }
		public string Result { get { return result_; } }
		public uint SeqNo { get { return seq_; } }
	}

	/// <summary>
	/// Cancel イベントのデータです。
	/// </summary>
	public class BTRemoteAccessCancelEventArgs : EventArgs {
		private string ip_;
		private uint seq_;

		public BTRemoteAccessCancelEventArgs(string ip, uint seq) {
			ip_ = ip;
			seq_ = seq;
		}

		public string Ip { get { return ip_; } }
		public uint SeqNo { get { return seq_; } }
	}

	/// <summary>
	/// SystemEvent イベントのデータです。
	/// </summary>
	public class BTRemoteAccessSystemEventArgs : EventArgs {
		/// <summary>
		/// The quit notice uses SYSTEM_QUIT_SUCCEED for both outcomes, so Str ("quit succeeded" or
		/// "quit failed") is what tells them apart.
		/// </summary>
		private SYSTEM_DEFINE kind_;
		private string str_;

		public BTRemoteAccessSystemEventArgs(SYSTEM_DEFINE kind, string str) {
			kind_ = kind;
			str_ = str;
		}

		public SYSTEM_DEFINE Kind { get { return kind_; } }
		public string Str { get { return str_; } }
	}
}
