/*
 * Re-raises the native request handler's events to application code, and starts and stops that
 * handler. The constructor creates one ReqHandlerProxy and subscribes to its four events. Each
 * handler writes a DebugLog line before and after passing the event on to this class's own
 * subscribers, with the proxy as sender. Setting Open to true starts the native side on the
 * current DataPort and FilePort, so both ports must be set before opening; setting it to false
 * calls the static Stop. The term-info file methods pass straight to the native library and do not
 * check Open.
 */
using	System;
using System.Runtime.CompilerServices;

namespace btnaviReqHandler {
	/// <summary>
	/// RequestArrival イベントハンドラのデリゲートです。
	/// </summary>
	public delegate void BTRemoteAccessRequestEventHandler(object sender, BTRemoteAccessRequestEventArgs e);

	/// <summary>
	/// Result イベントハンドラのデリゲートです。
	/// </summary>
	public delegate void BTRemoteAccessResultEventHandler(object sender, BTRemoteAccessResultEventArgs e);

	/// <summary>
	/// Cancel イベントハンドラのデリゲートです。
	/// </summary>
	public delegate void BTRemoteAccessCancelEventHandler(object sender, BTRemoteAccessCancelEventArgs e);

	/// <summary>
	/// SystemEvent イベントハンドラのデリゲートです。
	/// </summary>
	public delegate void BTRemoteAccessSystemEventHandler(object sender, BTRemoteAccessSystemEventArgs e);

	public class BTRemoteAccess2 {
		/// <summary>
		/// Default data port. Open reads it only when it starts the handler, so a change made while
		/// open takes effect at the next open.
		/// </summary>
		private ushort dataPort_		= 65000;
		private ushort filePort_		= 65003;
		/// <summary>
		/// Holding the proxy also keeps its callback delegate reachable for as long as the native
		/// side may call it.
		/// </summary>
		private ReqHandlerProxy reqHandler_;

		/// <summary>
		/// BTRemoteAccess2 クラスのインスタンスを作成します。
		/// </summary>
		public BTRemoteAccess2() {
			reqHandler_ = new ReqHandlerProxy();
			// All four subscriptions are made once, here, so each proxy event reaches exactly one
			// handler of this instance.
			reqHandler_.RequestArrival += new BTRemoteAccessRequestEventHandler(OnRequestArrival);
			reqHandler_.Result         += new BTRemoteAccessResultEventHandler(OnResult);
			reqHandler_.Cancel         += new BTRemoteAccessCancelEventHandler(OnCancel);
			reqHandler_.SystemEvent    += new BTRemoteAccessSystemEventHandler(OnSystemEvent);
		}

		/// <summary>
		/// True only after a successful Start and until Open is set to false; it starts out false.
		/// </summary>
		private bool isOpen_;

		#region "event"
		/// <summary>
		///  RequestArrival イベントは、リクエストを受け取ることを通知する場合に使用します。
		/// </summary>
		private BTRemoteAccessRequestEventHandler RequestArrival_;
		public event BTRemoteAccessRequestEventHandler RequestArrival {
			// Synchronized accessors lock on the instance, so adds and removes made from different
			// threads do not lose subscriptions.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { RequestArrival_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { RequestArrival_ -= value; }
		}

		/// <summary>
		///  Result イベントは、リクエストの処理結果を通知する場合に使用します。
		/// </summary>
		private BTRemoteAccessResultEventHandler Result_;
		public event BTRemoteAccessResultEventHandler Result {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { Result_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { Result_ -= value; }
		}

		/// <summary>
		///  Cancel イベントは、通知されたリクエストの送信元がキャンセルした場合に発生します。
		/// </summary>
		private BTRemoteAccessCancelEventHandler Cancel_;
		public event BTRemoteAccessCancelEventHandler Cancel {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { Cancel_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { Cancel_ -= value; }
		}

		/// <summary>
		///  SystemEvent イベントは、初期化や終了の結果を通知する場合に発生します。
		/// </summary>
		private BTRemoteAccessSystemEventHandler SystemEvent_;
		public event BTRemoteAccessSystemEventHandler SystemEvent {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { SystemEvent_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { SystemEvent_ -= value; }
		}

		private void OnRequestArrival(object sender, BTRemoteAccessRequestEventArgs e) {
			// With no subscriber the event is dropped and nothing is logged. OnSystemEvent
			// differs: it logs in every case.
			if( RequestArrival_ != null) {
				DebugLog._DebugPrint("RequestArrival st("+e.Ip+")\r\n");
				RequestArrival_(sender, e);
				DebugLog._DebugPrint("RequestArrival ed("+e.Ip+")\r\n");
			}
		}

		private void OnResult(object sender, BTRemoteAccessResultEventArgs e) {
			if( Result_ != null) {
				DebugLog._DebugPrint("Result st("+e.Ip+","+e.Result+")\r\n");
				Result_(sender, e);
				DebugLog._DebugPrint("Result ed("+e.Ip+")\r\n");
			}
		}

		private void OnCancel(object sender, BTRemoteAccessCancelEventArgs e) {
			if( Cancel_ != null) {
				DebugLog._DebugPrint("Cancel st("+e.Ip+")\r\n");
				Cancel_(sender, e);
				DebugLog._DebugPrint("Cancel ed("+e.Ip+")\r\n");
			}
		}

		private void OnSystemEvent(object sender, BTRemoteAccessSystemEventArgs e) {
			// Logged before the subscriber check, so system events are recorded even when nobody
			// listens.
			DebugLog._DebugPrint("SystemEvent st("+e.Str+")\r\n");
			if( SystemEvent_ != null) {
				SystemEvent_(sender, e);
			}
			DebugLog._DebugPrint("SystemEvent ed("+e.Str+")\r\n");
		}
		#endregion

		#region "Property"
		public int DataPort {
			set {
				// Only 0 and 65535 are rejected; any other value is stored as a ushort.
				if (value == 0 || value == ushort.MaxValue) throw new ArgumentOutOfRangeException();

				dataPort_ = (ushort)value;
			}
			get { return dataPort_; }
		}

		public int FilePort {
			set {
				if (value == 0 || value == ushort.MaxValue) throw new ArgumentOutOfRangeException();

				filePort_ = (ushort)value;
			}
			get { return filePort_; }
		}
		#endregion

		/// <summary>
		/// 端末情報管理外部ファイルを読み込む関数
		/// </summary>
		public int ReadTermInfoFile(string Filename)
		{
			// Returns the native result code unchanged.
			return ReqHandlerProxy.btrqReadTermInfoFile(Filename);
		}

		/// <summary>
		/// 端末情報管理テーブルを外部ファイルに書き込む関数
		/// </summary>
		public int WriteTermInfoFile(string Filename)
		{
			return ReqHandlerProxy.btrqWriteTermInfoFile(Filename);
		}

		public bool Open {
			set {
				// Setting the current value again does nothing, so a repeated Open = true does not
				// start the native side twice.
				if (isOpen_ == value) return;

				if (value) {
					// The broadcast and system ports are passed as 0; only the data and file ports
					// are configurable.
					int error = reqHandler_.Start(dataPort_, 0, 0, filePort_);
					if (error != 0) {
						isOpen_ = false;	// 他にインスタンスがある場合でも問答無用で false にセットする...
						// The exception message is the native error code as text, and Open stays
						// false.
						throw new Exception(error.ToString());
					}
				} else {
					// Stop is static and reports no result, so closing always clears isOpen_.
					ReqHandlerProxy.Stop();
				}

				isOpen_ = value;
			}
			get { return isOpen_; }
		}
	}
}
