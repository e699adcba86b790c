/*
 * Adapts the shared receiver behaviour to the RRRF-04 model: it reports that model string and
 * supplies model-04 read-message creation and parsing objects, both wired to the raw and read
 * queues it inherits.
 */
using System;

using com.codeminders.hidapi;
using com.garbeno.responsecardsdk.@internal;

namespace com.garbeno.responsecardsdk.@internal
{
	
	
	sealed internal class HidReceiver04:HidReceiver03
	{
		internal const int VID = 10136;
		internal const int PID = 1;
		
		private const System.String MODEL = "RRRF-04";
		
		public  HidReceiver04(HIDDevice hidDevice):base(hidDevice)
		{
		}
		
		override public System.String getModel()
		{
			return MODEL;
		}
		
		override protected internal CreateReadMessage getCreateReadMessage()
		{
			return new CreateReadMessage04(rawQueue, readQueue, this);
		}
		
		override protected internal ReadMessageParser getReadMessageParser()
		{
			return new ReadMessageParser04(this, readQueue);
		}
	}
}
