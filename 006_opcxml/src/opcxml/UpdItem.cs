/*
 * Holds the latest value of one subscribed item together with its subscription settings.
 * ChangeValue writes each new OPC reading into that value under a lock on the item and, when
 * buffering is on, first saves the previous value in the ring buffer.
 */
using System;
using OPCDA.NET; 

namespace opcxml
{

	/// <summary>
	/// Summary description for UpdItem.
	/// </summary>
	internal class UpdItem
	{
		internal System.Xml.XmlQualifiedName ReqType;
		internal double Deadband;
		internal bool DeadbandSpecified;
		internal int EffSamplingrate;
		internal bool EnableBuffering;
		internal SubsOpcGroup OwnerGroup;
		internal int OwnerGroupIndex; //index into SubsOpcGroup array
		internal OPCItemResult OpcItem;
		internal bool changed;
		internal xmldanet.xmlda.ItemValue Value;
		internal RingBuffer BufferValues;


		internal void ChangeValue(OPCItemState iVal)
		{
			lock(this)
			{
				// A value is buffered only once an earlier change has set it, so the value held
				// before any change is not pushed.
				if (EnableBuffering)
					if (changed)
					{
					    BufferValues.writeOver(Value);
					}
				Value.Value = iVal.DataValue; 
				// The OPC timestamp is a Windows file time, converted here to a local DateTime.
				Value.Timestamp = System.DateTime.FromFileTime(iVal.TimeStamp); 
				Value.TimestampSpecified = true; 
				SubsHlp.HndQuality (iVal.Quality, ref Value); 
				if (iVal.Error == ResultCode.S_OK) 
				{ 
					Value.ResultID = null; 
				} 
				else 
				{ 
					Value.ResultID = OpcErrorCode.GetErrorID(iVal.Error); 
				} 
				changed = true; 
			}
		}

		/// <summary>
		/// Copies field by field into an existing item; Value and BufferValues are shared with the
		/// copy, not duplicated.
		/// </summary>
		internal void Clone(UpdItem to)
		{
			to.ReqType = ReqType;
			to.Deadband = Deadband;
			to.DeadbandSpecified = DeadbandSpecified;
			to.EffSamplingrate = EffSamplingrate;
			to.EnableBuffering = EnableBuffering;
			to.OwnerGroup = OwnerGroup;
			to.OwnerGroupIndex = OwnerGroupIndex;
			to.OpcItem = OpcItem;
			to.changed = changed;
			to.Value = Value;
			to.BufferValues = BufferValues;
		}
	}
}
