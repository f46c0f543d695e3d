/*
 * Tests of the shared library: the stopwatch over the kernel32 stand-in, and the plug-in contract
 * whose Send and Receive handlers hand values back to the raiser through their ref argument.
 */
using System.Collections;
using System.Text;
using System.Threading;
using solrero.PlugIn;
using solrero.Timers;
using Xunit;

namespace solrero.Tests
{
	public class StdTimerTests
	{
		[Fact]
		public void TimerStopCoversTheSleepInMilliseconds()
		{
			StdTimer timer = new StdTimer();
			timer.TimerStart();
			Thread.Sleep(50);
			double elapsed = timer.TimerStop();
			Assert.InRange(elapsed, 50, 2000);
		}
	}

	public class PlugInTests
	{
		// A plug-in that sends a message, then receives one, as a host's plug-in would.
		class EchoPlugIn : PlugInInterface
		{
			public event PlugInInterface.WriteLogEventHandler WriteLog;
			public event PlugInInterface.StatusEventHandler Status;
			public event PlugInInterface.SendEventHandler Send;
			public event PlugInInterface.ReceiveEventHandler Receive;
			public int Sent;
			public string Received;

			public void Main(bool InUI, Hashtable Parms)
			{
				WriteLog?.Invoke(this, new logEventArgs("start"));
				sendEventArgs s = new sendEventArgs(Encoding.ASCII.GetBytes((string)Parms["msg"]));
				Send(this, ref s);
				Sent = s.BytesSent;
				receiveEventArgs r = new receiveEventArgs(new byte[0]);
				Receive(this, ref r);
				Received = Encoding.ASCII.GetString((byte[])r.Msg, 0, r.MsgLen);
				Status?.Invoke(this, new statusEventArgs(true));
			}
		}

		[Fact]
		public void HandlersHandBackThroughTheRefArgument()
		{
			EchoPlugIn plugIn = new EchoPlugIn();
			PlugInInterface host = plugIn;
			string log = null, wire = null;
			bool status = false;
			host.WriteLog += (source, e) => log = e.Msg;
			host.Status += (source, e) => status = e.Status;
			host.Send += (object source, ref sendEventArgs e) =>
			{
				wire = Encoding.ASCII.GetString((byte[])e.Msg);
				e.BytesSent = wire.Length;
			};
			host.Receive += (object source, ref receiveEventArgs e) =>
			{
				e.Msg = Encoding.ASCII.GetBytes("pong");
				e.MsgLen = 4;
			};

			host.Main(false, new Hashtable { { "msg", "ping" } });

			Assert.Equal("start", log);
			Assert.Equal("ping", wire);
			Assert.Equal(4, plugIn.Sent);
			Assert.Equal("pong", plugIn.Received);
			Assert.True(status);
		}
	}
}
