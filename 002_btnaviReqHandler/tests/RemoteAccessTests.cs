/*
 * Integration tests that start a BTRemoteAccess2 on a fresh port, run a separate terminal program
 * against it, and check both the events and fields the library sees and the text the terminal
 * prints back. Most tests open through Open, answer from a RequestArrival handler, then close.
 * Dispose closes whatever was opened last if a test fails first. Notifications that follow a
 * response arrive asynchronously, so some checks wait a fixed 300 ms.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using btnaviReqHandler;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace btnaviReqHandler.Tests {
	/// <summary>
	/// The library's jobs, with the terminal stand-in talking to a BTRemoteAccess2 through the
	/// request-handler stand-in.
	/// </summary>
	public class RemoteAccessTests : IDisposable {
		/// <summary>
		/// Shared port counter. Interlocked.Increment hands each opening the next number, so the
		/// first opening gets 46001 and its file port 46501.
		/// </summary>
		private static int port_ = 46000;

		private BTRemoteAccess2 open_;

		public void Dispose() {
			if( open_ != null ) {
				open_.Open = false;
			}
		}

		/// <summary>
		/// Runs the terminal stand-in and returns what it printed.
		/// </summary>
		internal static string Terminal(int port, params string[] args) {
			// The executable is looked up beside the test binaries, and -p and -t 5 are put before
			// the test's own arguments.
			ProcessStartInfo psi = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "terminal"),
				"-p " + port + " -t 5 " + string.Join(" ", args));
			psi.UseShellExecute = false;
			psi.RedirectStandardOutput = true;
			using( Process p = Process.Start(psi) ) {
				// Standard output is read to the end before WaitForExit, so a full pipe cannot
				// block the child while the test waits.
				string output = p.StandardOutput.ReadToEnd();
				p.WaitForExit();
				return output;
			}
		}

		private BTRemoteAccess2 Open(out int port) {
			BTRemoteAccess2 ra = new BTRemoteAccess2();
			port = Interlocked.Increment(ref port_);
			ra.DataPort = port;
			ra.FilePort = port + 500;
			ra.Open = true;
			return open_ = ra;
		}

		[Fact]
		public void PortsAndOpen() {
			BTRemoteAccess2 ra = new BTRemoteAccess2();
			// The port setters reject 0 and 65535 before any opening.
			Assert.Throws<ArgumentOutOfRangeException>(() => ra.DataPort = 0);
			Assert.Throws<ArgumentOutOfRangeException>(() => ra.FilePort = 65535);

			int port;
			BTRemoteAccess2 open = Open(out port);
			int requests = 0;
			open.RequestArrival += (s, e) => { requests++; ((BTHandy2)e.Handy).SendResponse(); };
			Assert.Contains("result=", Terminal(port, "count", "table=t"));

			// a second handler on the same port cannot start: the error code is the message
			BTRemoteAccess2 second = new BTRemoteAccess2();
			second.DataPort = port;
			Exception ex = Assert.Throws<Exception>(() => second.Open = true);
			Assert.False(second.Open);
			Assert.NotEqual("0", ex.Message);

			open.Open = false;
			// After closing, the terminal gets no result and the handler count stays at 1.
			Assert.DoesNotContain("result=", Terminal(port, "count", "table=t"));
			Assert.Equal(1, requests);
		}

		[Fact]
		public void EventsCarryIpAndSequence() {
			int port;
			BTRemoteAccess2 ra = new BTRemoteAccess2();
			ra.DataPort = port = Interlocked.Increment(ref port_);
			string system = "";
			// The handler is subscribed before Open so the init notification is recorded.
			ra.SystemEvent += (s, e) => system += e.Kind + ";";
			BTRemoteAccessRequestEventArgs request = null;
			BTRemoteAccessResultEventArgs result = null;
			BTRemoteAccessCancelEventArgs cancel = null;
			ra.RequestArrival += (s, e) => { request = e; e.Handy.SendResponse(); };
			ra.Result += (s, e) => result = e;
			ra.Cancel += (s, e) => cancel = e;
			ra.Open = true;
			open_ = ra;

			// The -s and -b options fix the sequence number and the address, which the assertions
			// below expect back as 41 and 127.0.0.9.
			Terminal(port, "-a", "-s", "41", "-b", "127.0.0.9", "select", "table=t");
			Assert.Equal("127.0.0.9", request.Ip);
			Assert.Equal(41u, request.SeqNo);
			Assert.Equal(RequestID.REQID_DB_SELECT, request.Handy.RequestID);
			Assert.Equal(RequestID.REQID_DB_SELECT, ((BTRequestDB2)request.Handy.Request).RequestID);
			Thread.Sleep(300);
			Assert.Equal("response reached", result.Result);
			Assert.Equal(41u, result.SeqNo);

			Terminal(port, "-s", "41", "-b", "127.0.0.9", "error", "type=3");
			Thread.Sleep(300);
			// The error notice reuses sequence 41, so the detail type is read and shows as
			// "error(3)".
			Assert.Equal("error(3)", result.Result);

			Terminal(port, "-s", "42", "-b", "127.0.0.9", "cancel");
			Thread.Sleep(300);
			Assert.Equal("127.0.0.9", cancel.Ip);
			Assert.Equal(42u, cancel.SeqNo);

			ra.Open = false;
			// Both init and quit are reported, in that order.
			Assert.Equal("SYSTEM_INIT_SUCCEEDED;SYSTEM_QUIT_SUCCEED;", system);
		}

		[Fact]
		public void TerminalInfoFileWrittenAndReadBack() {
			int port;
			BTRemoteAccess2 ra = Open(out port);
			ra.RequestArrival += (s, e) => e.Handy.SendResponse();
			Terminal(port, "-b", "127.0.0.21", "count", "table=t");
			string file = Path.GetTempFileName();
			File.WriteAllText(file, "7 127.0.0.77\n");
			// Reading returns 0. Writing keeps the entry read from the file next to one for the
			// terminal seen at 127.0.0.21. A missing file makes reading return -1.
			Assert.Equal(0, ra.ReadTermInfoFile(file));
			Assert.Equal(0, ra.WriteTermInfoFile(file));
			string table = File.ReadAllText(file);
			Assert.Matches(@"(?m)^\d+ 127\.0\.0\.21$", table);
			Assert.Contains("7 127.0.0.77\n", table);
			Assert.Equal(-1, ra.ReadTermInfoFile(file + ".missing"));
			ra.Open = false;
		}

		[Fact]
		public void FileTransferAndUserRequests() {
			int port;
			BTRemoteAccess2 ra = Open(out port);
			BTRequestFileTransfer2 transfer = null;
			BTRequestUser2 user = null;
			ra.RequestArrival += (s, e) => {
				if( e.Handy.Request is BTRequestFileTransfer2 ) {
					transfer = (BTRequestFileTransfer2)e.Handy.Request;
					((BTResponseFileTransfer2)e.Handy.Response).Size = 42;
				} else {
					user = (BTRequestUser2)e.Handy.Request;
					((BTResponseUser2)e.Handy.Response).ProcID = 9;
				}
				e.Handy.SendResponse();
			};

			// File transfers go to the file port, port + 500, while the user request below goes to
			// the data port.
			Assert.Contains("size=42", Terminal(port + 500, "send", "path=/up/", "name=a.dat", "ht=A.DAT", "opt1=x"));
			Assert.Equal(RequestID.REQID_F_SEND, transfer.RequestID);
			Assert.Equal("/up/", transfer.Directory);
			Assert.Equal("a.dat", transfer.Filename);
			Assert.Equal("A.DAT", transfer.DB_Filename);
			Assert.Equal("x", transfer.Option(1));

			Assert.Contains("procid=9", Terminal(port, "user", "type=3", "attach=1", "path=/p/", "name=n", "ht=h"));
			Assert.Equal(RequestID.REQID_USER, user.RequestID);
			Assert.Equal(3u, user.Type);
			Assert.Equal(1, user.Attach);
			Assert.Equal("n", user.FileName);
			Assert.Equal("h", user.HtFileName);
			ra.Open = false;
		}

		[Fact]
		public void RecordFieldsBothWays() {
			int port;
			BTRemoteAccess2 ra = Open(out port);
			BTRequestDB2 request = null;
			ra.RequestArrival += (s, e) => {
				request = (BTRequestDB2)e.Handy.Request;
				BTResponseDB2 response = (BTResponseDB2)e.Handy.Response;
				response.Result = 2;
				response.ResultValues.Count = 2;
				response.ResultValues[0].Index = 1;
				response.ResultValues[0].Value = "ｱｲｳ";
				response.ResultValues[1].Index = 4;
				response.ResultValues[1].Value = "";
				e.Handy.SendResponse();
			};

			// Values follow index@operation:value, so new=3@9:1 gives index 3 with operation 9,
			// SUBTRACT.
			string output = Terminal(port, "update", "table=stock", "key=0:A01", "new=2@7:5", "new=3@9:1", "sql=x", "opt1=extract:123456789012");
			Assert.Equal("stock", request.TableName);
			Assert.Equal(1, request.KeyValues.Count);
			Assert.Equal("A01", request.KeyValues[0].Value);
			Assert.Equal(2, request.NewValues.Count);
			Assert.Equal(3, request.NewValues[1].Index);
			Assert.Equal(ArithmeticOperation.SUBTRACT, request.NewValues[1].Operation);
			Assert.Equal("5", request.NewValues[0].Value);
			Assert.Equal("x", (string)request.SQL);
			Assert.Equal("extract:123456789012", request.Option(1));
			// The half-width katakana are sent as the Shift-JIS bytes B1 B2 B3, and fields given
			// only an index go out with operation 0.
			Assert.Contains("ret=2\nfield=1@0:\\xB1\\xB2\\xB3\nfield=4@0:\n", output);
			// disposing a request whose records were never read as a table
			request.Dispose();
			ra.Open = false;
		}

		[Fact]
		public void FileRequestFieldsAndAnswer() {
			int port;
			BTRemoteAccess2 ra = Open(out port);
			BTRequestFile2 request = null;
			ra.RequestArrival += (s, e) => {
				request = (BTRequestFile2)e.Handy.Request;
				BTResponseFile2 response = (BTResponseFile2)e.Handy.Response;
				response.DataBinary = new byte[] { 0x41, 0xFF };
				response.Result = -1100;
				response.Pos = 12;
				response.Size = 2;
				e.Handy.SendResponse();
			};

			// mode=0x08 maps to WriteFileAdd, and Size is 5, the length of "hello".
			string output = Terminal(port + 500, "write", "path=/d/", "name=f.txt", "pos=10", "mode=0x08", "data=hello");
			Assert.Equal(RequestID.REQID_F_WRITE, request.RequestID);
			Assert.Equal(UpDown_ModeCode.WriteFileAdd, request.Mode);
			Assert.Equal(10, request.Position);
			Assert.Equal(5, request.Size);
			Assert.Equal("hello", System.Text.Encoding.ASCII.GetString(request.Databinary));
			// The two response bytes 0x41 and 0xFF print as A and \xFF.
			Assert.Contains("data=A\\xFF\nret=-1100\npos=12\nsize=2\n", output);
			ra.Open = false;
		}

		[Fact]
		public void CancelledRequestIsNoLongerValid() {
			int port;
			BTRemoteAccess2 ra = Open(out port);
			BTHandy2 handy = null;
			ManualResetEvent arrived = new ManualResetEvent(false);
			// The handler keeps the handle without answering, so the terminal's delete run is
			// started on its own thread.
			ra.RequestArrival += (s, e) => { handy = e.Handy; arrived.Set(); };
			ra.Cancel += (s, e) => { };

			Thread waiting = new Thread(() => Terminal(port, "-s", "77", "-b", "127.0.0.31", "delete", "table=t"));
			waiting.Start();
			Assert.True(arrived.WaitOne(5000));
			Assert.True(handy.IsValid());
			// A cancel for the same sequence 77 changes what IsValid reads back for the terminal,
			// so the kept handle stops matching.
			Terminal(port, "-s", "77", "-b", "127.0.0.31", "cancel");
			Thread.Sleep(300);
			Assert.False(handy.IsValid());
			// Waits for the first terminal run to finish before closing the handler.
			waiting.Join();
			ra.Open = false;
		}
	}
}
