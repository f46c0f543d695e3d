/*
 * Event-argument classes carry a log message, a status flag, outgoing bytes or incoming bytes
 * between a plug-in and its host, and PlugInInterface declares the four events that use them plus
 * the Main entry method. Send and Receive handlers take their arguments by ref. The raiser
 * therefore sees what a handler stores in BytesSent, or in Msg and MsgLen, after the event
 * returns.
 */
using System;
using System.Collections;

namespace solrero.PlugIn
{
	#region Event Info
	
	// Log Event
	// ---------------------------- //
	public class logEventArgs : System.EventArgs
	{
		private string nMsg;
		
		// Constructor
		public logEventArgs(string szMsg) 
		{
			this.nMsg = szMsg;
		}
		
		// public readonly data members
		public string Msg
		{
			get 
			{
				return this.nMsg;
			}
		}
	}
	
	// Send Event
	// ---------------------------- //
	public class sendEventArgs : System.EventArgs
	{
		/// <summary>
		/// Holds a copy of the outgoing bytes, so changes the caller makes to its own array after
		/// construction do not show here.
		/// </summary>
		private byte[] nMsg;
		private System.Int32 iBytesSent;

		//constructor 
		public sendEventArgs(byte[] bMsg) 
		{
			nMsg = new byte[bMsg.Length];
			bMsg.CopyTo(nMsg,0);
			iBytesSent = 0;//since no bytes have been sent yet
		}
		
		// public data members
		public System.Array Msg 
		{//returns the message passed out 
			get 
			{
				return nMsg;
			}
		}
		/// <summary>
		/// Starts at zero, and a Send handler sets it to the total sent so the raiser can read it
		/// back once the handler returns.
		/// </summary>
		public System.Int32 BytesSent 
		{//set this property to the total bytes that have been sent
			set 
			{                     
				iBytesSent = value;                
			}
			get 
			{
				return iBytesSent;
			}
		}
	}

	// Receive Event
	// ---------------------------- //
	public class receiveEventArgs : System.EventArgs
	{
		private byte[] nMsg;
		private int iMsgLen;


		// Constructor
		// ---------- //
		public receiveEventArgs(byte[] bMsg)
		{
			iMsgLen = 0;
		}

		// public data members
		// -------------------------- //

		// return the message sent in
		public System.Array Msg
		{
			get
			{
				return nMsg;
			}
			// Copies the given array instead of keeping a reference, so the stored bytes stay
			// apart from the caller's buffer.
			set
			{
				nMsg = new byte[value.Length];
				value.CopyTo(nMsg, 0);
			}
		}

		// Set this property to the length
		// of the message.
		// -------------------------------- //
		public int MsgLen
		{
			// Kept separately from Msg, so a handler that fills Msg also sets this to say how long
			// the message is.
			get
			{
				return iMsgLen;
			}
			set
			{
				iMsgLen = value;
			}
		}

	}

	// Status Event
	// -------------------- //
	public class statusEventArgs : System.EventArgs
	{
		private bool nStat;

		// Constructor
		// ---------- //
		public statusEventArgs(bool bStat)
		{
			nStat = bStat;
		}

		// public readonly property
		// ------------------------- //
		public bool Status
		{
			get
			{
				return nStat;
			}
		}
	}

	#endregion


	// INTERFACE
	// ---------------------- //
	public interface PlugInInterface
	{
		#region public events and delegates

		// Public event for the write log
		// --------------------------------- //
		event solrero.PlugIn.PlugInInterface.WriteLogEventHandler WriteLog;

		// Delegate for the event handler
		// ------------------------------ //
		public delegate void WriteLogEventHandler(object source, logEventArgs e);


		// Public event for the status
		// ------------------------------ //
		event solrero.PlugIn.PlugInInterface.StatusEventHandler Status;

		// Delegate for the event   
		public delegate void StatusEventHandler(object source, statusEventArgs e);


		// Public event for the send
		// ------------------------------------ //
		event solrero.PlugIn.PlugInInterface.SendEventHandler Send;

		// Delegate for the eventhandler
		public delegate void SendEventHandler(object source, ref sendEventArgs e);


		// Public event for the receive
		// ------------------------------------- //
		event solrero.PlugIn.PlugInInterface.ReceiveEventHandler Receive;

		// Delegate for the eventhandler
		public delegate void ReceiveEventHandler(object source, ref receiveEventArgs e);

		#endregion

		// public methods
		// -------------------- //
		void Main(System.Boolean InUI, System.Collections.Hashtable Parms);
		
	}
}
