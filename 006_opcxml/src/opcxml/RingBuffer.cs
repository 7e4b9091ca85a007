/*
 * Keeps a fixed number of item values in first-in, first-out order, dropping the oldest when full.
 * writeOver stores a copy of each value, and read hands back the oldest or null when empty; both
 * move the two indexes, count and the Overflow flag under a lock on the instance.
 */
namespace opcxml
{
	/// <summary>
	/// Summary description for RingBuffer.
	/// </summary>
	internal class RingBuffer
    {
		internal bool Overflow;

		int size;
		int count; 
		int writeIndex;
		int readIndex;

		xmldanet.xmlda.ItemValue [] Values;

		internal RingBuffer (int len)
		{
			size = len;
			count = 0;
			writeIndex = 0;
			readIndex = 0;
			Values = new xmldanet.xmlda.ItemValue[len];
			Overflow = false;
		}

		/// <summary>
		/// Copies each field into a fresh ItemValue, so later changes to the caller's object do not
		/// alter the stored entry; the Value field itself is copied as a reference.
		/// </summary>
		internal void writeOver (xmldanet.xmlda.ItemValue val)
		{
			lock(this)
			{
				Values[writeIndex] = new xmldanet.xmlda.ItemValue();
				Values[writeIndex].ClientItemHandle = val.ClientItemHandle;
				Values[writeIndex].DiagnosticInfo = val.DiagnosticInfo;
				Values[writeIndex].ResultID = val.ResultID;
				Values[writeIndex].ItemName = val.ItemName;
				Values[writeIndex].ItemPath = val.ItemPath;
				Values[writeIndex].Quality = val.Quality;
				Values[writeIndex].Timestamp = val.Timestamp;
				Values[writeIndex].TimestampSpecified = val.TimestampSpecified;
				Values[writeIndex].Value = val.Value;
				Values[writeIndex].ValueTypeQualifier = val.ValueTypeQualifier;
				writeIndex++;
				if (writeIndex >= size)
				{
					writeIndex = 0;
				}
				// When full, the oldest entry has just been overwritten, so readIndex moves on
				// past it: for size 3, a fourth write leaves writeIndex and readIndex both at 1
				// and count at 3.
				if (count < size)
				{
					count++;
				}
				else
				{   // buffer is full so there is an overflow
					Overflow = true;
					readIndex ++;
					if (readIndex >= size)
                    {
						readIndex = 0;
					}
				}
			}
		}

		internal xmldanet.xmlda.ItemValue read ()
		{
			if (count > 0)
			{
				lock(this)
				{
					xmldanet.xmlda.ItemValue val = Values[readIndex];
					readIndex ++;
					if (readIndex >= size)
					{
						readIndex = 0;
					}
					count--;
					// Any successful read clears Overflow, so it reports only a loss since the
					// last read.
					Overflow = false;
					return val;
				}
			}
			else
			{
				return null;
			}
		}

		internal int GetCount ()
		{
			return count;
		}
	}
}
