/*
 * Connects the native RequestHandler library to managed events. Start registers OnMessage as the
 * native callback. Each callback splits wParam into a connection index and an ID. For a request,
 * it reads the request from native code into a shared buffer and raises RequestArrival with a
 * BTHandy2 that carries a typed request and an empty reply; for other notices it raises Result,
 * Cancel or SystemEvent directly. All four readers reuse one pBuffer and pSeqNum pair, so each
 * request is copied into managed objects before the next read. SendResponse picks the native
 * overload from the reply's runtime type name and frees the struct after sending.
 */
using	System;
using	System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace btnaviReqHandler {
	/// <summary>
	/// These values are the low 16 bits of the callback's wParam. OnMessage routes the DB, file,
	/// transfer and user IDs; the IDs from 0x32 upward are not named in its switch.
	/// </summary>
	public enum RequestID {
		REQID_DB_SELECT				= 0x01,  // ŒŸõ					// DB‚Ö‚ÌƒŠƒNƒGƒXƒg
		REQID_DB_COUNT				= 0x02,  // ŒŸõ(ŒŒ”,‘I‘ğ,SQL???)
		REQID_DB_SELECT_INTO_FILE	= 0x03,  // ŒŸõ(“W‘Ö)	// ‹ÇêŒŸõ&ƒJ[ƒeƒŒ
		REQID_DB_UPDATE				= 0x04,  // XV
		REQID_DB_INSERT				= 0x05,  // }“ü
		REQID_DB_DELETE				= 0x06,  // íœ
		REQID_DB_INIT				= 0x07,  // DBBT‰Šú
		REQID_DB_FIN				= 0x08,  // DBBTI—¹
		REQID_DB_FETCH_F			= 0x09,  // ÓØİ
		REQID_DB_FETCH_B			= 0x0a,  // ÓØİ(‹t)
		REQID_DB_SQLDIRECT			= 0x0b,  // SQLDIRECT
		REQID_F_READ				= 0x14,  // ƒtƒ@ƒCƒ‹‘€ìA“Ç‚İ
		REQID_F_WRITE				= 0x15,  // ƒtƒ@ƒCƒ‹‘€ìA‘‚«
		REQID_F_SEND				= 0x1E,  // ƒtƒ@ƒCƒ‹‘¼‘€ì(""ã‘‚«)
		REQID_F_RECV				= 0x1F,  // ƒtƒ@ƒCƒ‹‘—M'01/07/25
		REQID_USER					= 0x28,  // ƒ†[ƒUˆÃØ
		REQID_INFO					= 0x32,
		REQID_SECUCHECK				= 0x33,
		REQID_DLGCHECK				= 0x34,
		REQID_BROADCAST				= 0x35,
		REQID_BCASTRPCGTWY			= 0x36,
		REQID_IPLIST				= 0x37,
		REQID_CREATE				= 0x38,
		REQID_IP2COMLIST			= 0x39,
	};

	/// <summary>
	/// Signature the native library calls back through; the managed side always returns 0.
	/// </summary>
	internal delegate int ReqHandlerCallback(IntPtr lpVoid, int wParam, uint lParam);

	internal class ReqHandlerProxy {
		/// <summary>
		/// Holding the delegate in a field keeps it reachable. The native side keeps only a
		/// function pointer, and a collected delegate would break later callbacks.
		/// </summary>
		internal ReqHandlerCallback CB;
		/// <summary>
		/// A 4-byte sequence slot and a 34 KB request buffer, allocated once per proxy and freed
		/// only by the finalizer.
		/// </summary>
		internal IntPtr pSeqNum,pBuffer;

		[DllImport("RequestHandler.dll")]
		private static extern int btrqInitEx(int lpVoid, ReqHandlerCallback lpFunc, ushort uDataPort, ushort uBroadCastPort ,ushort uSysPort, ushort uFilePort);
		[DllImport("RequestHandler.dll")]
		private static extern void btrqQuit();
		[DllImport("RequestHandler.dll")]
		private static extern int btrqGetReqAttr(int index, int kind, IntPtr p);
		[DllImport("RequestHandler.dll")]
		private static extern int btrqSetReqAttr(int index, int kind, int nVal);
		[DllImport("RequestHandler.dll")]
		private static extern int btrqGetRequest(int lReqId, int index, int nSize, IntPtr lpData, IntPtr pSeqNum);
		[DllImport("RequestHandler.dll")]
		private static extern int btrqSendResponse(int index, int seqno, int nSize, ref RES_DB_DATA lpData);
		[DllImport("RequestHandler.dll")]
		private static extern int btrqSendResponse(int index, int seqno, int nSize, ref RES_FILE_ACCESS lpData);
		[DllImport("RequestHandler.dll")]
		private static extern int btrqSendResponse(int index, int seqno, int nSize, ref RES_FILE_TRNC lpData);
		[DllImport("RequestHandler.dll")]
		private static extern int btrqSendResponse(int index, int seqno, int nSize, ref RES_USER lpData);
		[DllImport("RequestHandler.dll")]
		internal static extern int btrqReadTermInfoFile(string filename);
		[DllImport("RequestHandler.dll")]
		internal static extern int btrqWriteTermInfoFile(string filename);


		internal ReqHandlerProxy() {
			CB = new ReqHandlerCallback(OnMessage);
			this.pSeqNum = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(int)));
			// Every GetRequest reader passes buff_size_ as the limit, so the buffer must be at
			// least that large.
			this.pBuffer = Marshal.AllocHGlobal(buff_size_);
		}

		~ReqHandlerProxy() {
			Marshal.FreeHGlobal(pSeqNum);
			Marshal.FreeHGlobal(pBuffer);
		}

		/// <summary>
		/// 34816 bytes, the most that any btrqGetRequest call may write.
		/// </summary>
		private const int buff_size_ = 34 * 1024;

		// event
		private BTRemoteAccessRequestEventHandler RequestArrival_;
		/// <summary>
		/// Synchronized accessors lock on the proxy, so handlers can be added and removed from
		/// different threads.
		/// </summary>
		internal event BTRemoteAccessRequestEventHandler RequestArrival {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { RequestArrival_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { RequestArrival_ -= value; }
		}

		private BTRemoteAccessResultEventHandler Result_;
		internal event BTRemoteAccessResultEventHandler Result {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { Result_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { Result_ -= value; }
		}

		private BTRemoteAccessCancelEventHandler Cancel_;
		internal event BTRemoteAccessCancelEventHandler Cancel {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { Cancel_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { Cancel_ -= value; }
		}

		private BTRemoteAccessSystemEventHandler SystemEvent_;
		internal event BTRemoteAccessSystemEventHandler SystemEvent {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { SystemEvent_ += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { SystemEvent_ -= value; }
		}

		internal int OnMessage(IntPtr lpVoid, int wParam, uint lParam) {
			// The high 16 bits give the connection index and the low 16 bits give the ID; for
			// example, wParam 0x00030001 gives Index 3 and ReqId 1 (DB select).
			int Index = wParam >>16;

			int ReqId = wParam & 0xffff;

			string str;
			RES_ERR err_data;
			int seq;

			// Logged before dispatch. GetIp queries the native side again for each message.
			DebugLog._DebugPrint("OnMessage\t["+lParam.ToString()+"]["+ReqId.ToString()+"]["+GetIp(Index)+"]\r\n");

			switch(ReqId) {
			case (short)RequestID.REQID_DB_SELECT:
			case (short)RequestID.REQID_DB_COUNT:
			case (short)RequestID.REQID_DB_SELECT_INTO_FILE:
			case (short)RequestID.REQID_DB_UPDATE:
			case (short)RequestID.REQID_DB_INSERT:
			case (short)RequestID.REQID_DB_DELETE:
			case (short)RequestID.REQID_DB_INIT:
			case (short)RequestID.REQID_DB_FIN:
			case (short)RequestID.REQID_DB_FETCH_F:
			case (short)RequestID.REQID_DB_FETCH_B:
			case (short)RequestID.REQID_DB_SQLDIRECT:
				GetRequestDB(ReqId, Index, lParam);
				break;
			case (short)RequestID.REQID_F_READ:
			case (short)RequestID.REQID_F_WRITE:
				GetRequestFile(ReqId, Index, lParam);
				break;
			case (short)RequestID.REQID_F_SEND:
			case (short)RequestID.REQID_F_RECV:
				GetRequestFileTrans(ReqId, Index, lParam);
				break;
			case (short)RequestID.REQID_USER:
				GetRequestUser(ReqId, Index, lParam);
				break;
			case (short)RES_RESULT.REQID_RESULT_PAIR:
				// lParam is passed on as the request's sequence number, so the subscriber can
				// match the result to its request.
				Result_.Invoke(this, new BTRemoteAccessResultEventArgs(GetIp(Index), "response reached", lParam));
				break;
			case (short)RES_RESULT.REQID_ERR:
				// The error record shares pBuffer with requests. Its type is reported only when
				// the stored sequence equals lParam; otherwise the message shows the stored
				// sequence.
				btrqGetRequest(ReqId, Index, Marshal.SizeOf(typeof(RES_ERR)), this.pBuffer, this.pSeqNum);
				seq = Marshal.ReadInt32(this.pSeqNum);
				if( seq == lParam ) {
					err_data = (RES_ERR)Marshal.PtrToStructure(this.pBuffer, typeof(RES_ERR));
					str = "error("+err_data.type.ToString()+")";
				}
				else {
					str = "error(seq="+seq.ToString()+")";
				}
				Result_.Invoke(this, new BTRemoteAccessResultEventArgs(GetIp(Index), str, lParam));
				break;
			case (short)RES_RESULT.REQID_CANCEL:
				Cancel_.Invoke(this, new BTRemoteAccessCancelEventArgs(GetIp(Index), lParam));
				break;
			case (short)SYSTEM_DEFINE.SYSTEM_INIT_SUCCEEDED:
				SystemEvent_.Invoke(this, new BTRemoteAccessSystemEventArgs(SYSTEM_DEFINE.SYSTEM_INIT_SUCCEEDED, "init succeeded"));
				break;
			case (short)SYSTEM_DEFINE.SYSTEM_INIT_FAILED:
				SystemEvent_.Invoke(this, new BTRemoteAccessSystemEventArgs(SYSTEM_DEFINE.SYSTEM_INIT_FAILED, "init failed"));
				break;
			case (short)RES_RESULT.REQID_ERR_RECOVER:
				Result_.Invoke(this, new BTRemoteAccessResultEventArgs(GetIp(Index), "error recovered", lParam));
				break;
			case (short)SYSTEM_DEFINE.SYSTEM_QUIT_SUCCEED:
				// Index 0 is reported as success and any other index as failure; both carry the
				// SYSTEM_QUIT_SUCCEED code.
				if( Index == 0 ) {
					SystemEvent_.Invoke(this, new BTRemoteAccessSystemEventArgs(SYSTEM_DEFINE.SYSTEM_QUIT_SUCCEED, "quit succeeded"));
				}
				else {
					SystemEvent_.Invoke(this, new BTRemoteAccessSystemEventArgs(SYSTEM_DEFINE.SYSTEM_QUIT_SUCCEED, "quit failed"));
				}
				break;
			default:
				break;
			}

			return 0;
		}

		internal int Start(ushort dp, ushort bp, ushort sp, ushort fp) {
			// The context argument is always 0, and CB is the field that keeps the delegate
			// reachable.
			return btrqInitEx(0, CB, dp, bp, sp, fp);
		}

		private void GetRequestDB(int reqID, int index, uint seq) {
			string	ipstr = GetIp(index);
			REQ_DB_ACCESS	req_db_access;
			// Created before the read so that the index, address, ID and callback sequence are
			// captured even when no request is attached.
			BTHandy2 han	= new BTHandy2(index, ipstr, ((RequestID)reqID), seq);

			// an Š—‚’u“‚«”ò‚Î‚³‚ê‚È‚¢
			btrqGetRequest(
				  reqID,
				  index,
				  buff_size_,
				  this.pBuffer,
				  this.pSeqNum
			);

			// Read after btrqGetRequest has filled the slot; it identifies which request now sits
			// in pBuffer.
			int RSeq = Marshal.ReadInt32(this.pSeqNum);

			// PtrToStructure copies the fixed fields out of the shared buffer into a managed
			// struct.
			req_db_access  = (REQ_DB_ACCESS)Marshal.PtrToStructure(this.pBuffer, typeof(REQ_DB_ACCESS));

			DebugLog._DebugPrint("GetRequestDB\t["+seq.ToString()+"]["+reqID.ToString()+"]["+ipstr+"]\r\n");

			// When the stored sequence differs from the callback's, subscribers get a null handle
			// with the callback's sequence, and no request object is built.
			if( RSeq != seq ) {
				// ‰“ü‚Ì‚Æ‚«‚Ö‚Ì‘Îô
				RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, null, seq));
				return;
			}

			// RSeq equals seq here, so the request and its reply share the callback's sequence
			// number.
			han.request_  = new BTRequestDB2(RSeq, (ushort)reqID, ref req_db_access, ipstr);
			han.response_ = new BTResponseDB2(RSeq);

			RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, han, seq));
		}

		private void GetRequestFile(int reqID, int index, uint seq) {
			string						ipstr = GetIp(index);
			BTHandy2	han			= new BTHandy2(index, ipstr, ((RequestID)reqID), seq);
			REQ_FILE_ACCESS	req_file_access;

			btrqGetRequest(
				 reqID,
				 index,
				 buff_size_,
				 this.pBuffer,
				 this.pSeqNum
			);
			
			int RSeq = Marshal.ReadInt32(this.pSeqNum);

			// Same pattern as GetRequestDB: the copy is taken from pBuffer before any other read
			// can overwrite it.
			req_file_access  = (REQ_FILE_ACCESS)Marshal.PtrToStructure(this.pBuffer, typeof(REQ_FILE_ACCESS));

			DebugLog._DebugPrint("GetRequestFile\t["+seq.ToString()+"]["+reqID.ToString()+"]["+ipstr+"]\r\n");

			// On a sequence mismatch, subscribers receive a null handle and must check for it.
			if( RSeq != seq ) {
				// ‰“ü‚Ì‚Æ‚«‚Ö‚Ì‘Îô
				RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, null, seq));
				return;
			}

			han.request_  = new BTRequestFile2(RSeq, (ushort)reqID, ref req_file_access, ipstr);
			han.response_ = new BTResponseFile2(RSeq);

			RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, han, seq));
		}

		private void GetRequestFileTrans(int reqID, int index, uint seq) {
			string	ipstr = GetIp(index);
			REQ_FILE_TRNC	req_file_trnc;
			BTHandy2 han	= new BTHandy2(index, ipstr, ((RequestID)reqID), seq);

			// an Š—‚’u“‚«”ò‚Î‚³‚ê‚È‚¢
			btrqGetRequest(
				  reqID,
				  index,
				  buff_size_,
				  this.pBuffer,
				  this.pSeqNum
			);

			int RSeq = Marshal.ReadInt32(this.pSeqNum);

			// Copies the transfer descriptor out of the shared buffer; the strings become managed
			// copies.
			req_file_trnc = (REQ_FILE_TRNC)Marshal.PtrToStructure(this.pBuffer, typeof(REQ_FILE_TRNC));

			DebugLog._DebugPrint("GetRequestFileTrans\t["+seq.ToString()+"]["+reqID.ToString()+"]["+ipstr+"]\r\n");

			// On a sequence mismatch, a null handle is raised with the callback's sequence.
			if( RSeq != seq ) {
				// ‰“ü‚Ì‚Æ‚«‚Ö‚Ì‘Îô
				RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, null, seq));
				return;
			}

			han.request_  = new BTRequestFileTransfer2(RSeq, (ushort)reqID, ref req_file_trnc, ipstr);
			han.response_ = new BTResponseFileTransfer2(RSeq);

			RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, han, seq));
		}

		private void GetRequestUser(int reqID, int index, uint seq) {
			string									ipstr = GetIp(index);
			BTHandy2				han		= new BTHandy2(index, ipstr, ((RequestID)reqID), seq);
			REQ_USER				req_user;

			btrqGetRequest(
				  reqID,
				  index,
				  buff_size_,
				  this.pBuffer,
				  this.pSeqNum
			);

			int RSeq = Marshal.ReadInt32(this.pSeqNum);

			// Copies the user request out of the shared buffer before the handler can run.
			req_user  = (REQ_USER)Marshal.PtrToStructure(this.pBuffer, typeof(REQ_USER));

			DebugLog._DebugPrint("GetRequestUser\t["+seq.ToString()+"]["+reqID.ToString()+"]["+ipstr+"]\r\n");

			// On a sequence mismatch, a null handle is raised with the callback's sequence.
			if( RSeq != seq ) {
				// ‰“ü‚Ì‚Æ‚«‚Ö‚Ì‘Îô
				RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, null, seq));
				return;
			}

			han.request_  = new BTRequestUser2(RSeq, (ushort)reqID, ref req_user, ipstr);
			han.response_ = new BTResponseUser2(RSeq);

			RequestArrival_.Invoke(this, new BTRemoteAccessRequestEventArgs(ipstr, han, seq));
		}

		/// <summary>
		/// Static, so it is not tied to any proxy instance and is not given a port or index.
		/// </summary>
		internal static void Stop() {
			btrqQuit();
		}

		internal static int SendResponse(int index, int seqno, IResponse res) {
			int 		rt=-1;

			// Matches on the exact type name, so a derived class or any other IResponse falls
			// through and returns -1 without sending.
			switch(res.GetType().Name) {
			case "BTResponseDB2":
				RES_DB_DATA		rd = ((BTResponseDB2)res).GetStruct();
				// The size passed is that of the marshalled struct. The native side receives the
				// sequence number both as the seqno argument and inside the struct.
				rt = btrqSendResponse(index, seqno, Marshal.SizeOf(rd), ref rd);
				DebugLog._DebugPrint("Free st\r\n");
				// Releases what GetStruct allocated for the record. This runs after the send
				// whether or not the send succeeded.
				rd.Free();
				DebugLog._DebugPrint("Free ed\r\n");
				break;
			case "BTResponseFile2":
				RES_FILE_ACCESS	rfa = ((BTResponseFile2)res).GetStruct();
				rt = btrqSendResponse(index, seqno, Marshal.SizeOf(rfa), ref rfa);
				rfa.Free();
				break;
			case "BTResponseFileTransfer2":
				RES_FILE_TRNC	rft = ((BTResponseFileTransfer2)res).GetStruct();
				rt = btrqSendResponse(index, seqno, Marshal.SizeOf(rft), ref rft);
				rft.Free();
				break;
			case "BTResponseUser2":
				RES_USER		ru = ((BTResponseUser2)res).GetStruct();
				rt = btrqSendResponse(index, seqno, Marshal.SizeOf(ru), ref ru);
				ru.Free();
				break;
			}

			return rt;
		}

		/// <summary>
		/// Reads attribute kind 5 as an int. A negative native return gives 0, so 0 can mean either
		/// failure or a real 0.
		/// </summary>
		internal static uint GetSeq(int index) {
			IntPtr	pSeqNum;
			uint	ret;

			// Each call uses its own 4-byte block, freed before return, so it does not touch the
			// shared pSeqNum.
			pSeqNum = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(int)));

			if (btrqGetReqAttr(index, 5, pSeqNum) < 0) {
				ret = 0;
			} else ret = (uint)Marshal.ReadInt32(pSeqNum);

			Marshal.FreeHGlobal(pSeqNum);

			return ret;
		}

		/// <summary>
		/// Reads attribute kind 1 into 4 bytes and writes each byte in memory order as a decimal
		/// part joined by dots. A failed read returns an empty string.
		/// </summary>
		private string GetIp(int index) {
			string	ipstr = null;

			IntPtr	pIP;

			pIP = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(int)));

			if( btrqGetReqAttr(index, 1, pIP) < 0 ) {
				ipstr = "";
			}
			else {
				for( int i = 0; i < 4; i++ ) {
					byte uc = Marshal.ReadByte(pIP, i);
					if( ipstr == null ) {
						ipstr = uc.ToString("0");
					}
					else {
						ipstr = ipstr+"."+uc.ToString("0");
					}
				}
			}

			Marshal.FreeHGlobal(pIP);
			return ipstr;
		}
	}
}
