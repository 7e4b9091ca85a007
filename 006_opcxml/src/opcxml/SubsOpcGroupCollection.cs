/*
 * Holds OPC groups made for subscriptions in a slot array that grows in steps of 10. A removed
 * group leaves a null slot rather than shifting the others, so the index Add returns stays valid
 * for that group, and Add fills the first free slot before growing. Add and Remove take the shared
 * mutex; the enumerator walks the array it was given and skips empty slots.
 */
using System;
using System.Collections;
using OPCDA.NET;

namespace opcxml
{
	internal class SubsOpcGroup
	{
		internal bool DataChangeEnabled;
		internal daGateway gWay;
		internal OpcGroup OpcGrp;
		internal int SamplingRate;
		internal double Deadband;
		internal UpdItemCollection Items;
	}

	/// <summary>
	/// Summary description for SubsOpcGroupCollection.
	/// </summary>
	internal class SubsOpcGroupCollection
	{
		protected int SizeInc = 10;
		protected SubsOpcGroup[] data = new SubsOpcGroup[10];
		protected int cnt = 0;
		System.Threading.Mutex mtx = new System.Threading.Mutex();

		internal void Lock()
		{
			mtx.WaitOne();
		}

		internal void Unlock()
		{
			mtx.ReleaseMutex();
		}

		internal int Count
		{
			get {return cnt;}
		}

		internal int Length
		{
			get {return data.Length;}
		}

		internal int Add(SubsOpcGroup item) 
		{
			Lock();

			int len = data.Length;
			int i;
			for (i = 0; i < len; i++)
			{
				if (data[i] == null)
				{
					data[i] = item;
					cnt++;
					Unlock();
					return i;					
				}
			}
			// No free slot: copy into an array 10 longer and place the item at the old length, so
			// with 10 slots full it lands at index 10.
			SubsOpcGroup[] tmp = new SubsOpcGroup[len + SizeInc]; 
			data.CopyTo (tmp, 0); 
			tmp[len] = item;
			cnt++;
			data = tmp;
			Unlock();
			return len;
		}

		internal void Remove (SubsOpcGroup item)
		{
			Lock();
			for (int i = 0; i < data.Length; i++)
			{
				if (data[i] == item)
				{
					data[i] = null;
					cnt--;
					Unlock();
					return;
				}
			}
			Unlock();
		}

		internal void RemoveAt(int index) 
		{
			if (data[index] != null)
			{
				data[index] = null;
				cnt--;
			}
		}

		internal SubsOpcGroup Item (int Index)
		{
			return data[Index]; 
		}

		internal int Index (SubsOpcGroup item)
		{
			for (int i = 0; i < data.Length; i++)
			{
				if (data[i] == item)
				{
					return i;					
				}
			}
			return -1; 
		}
		public IEnumerator GetEnumerator ()
		{
			// The enumerator keeps the array current at this call; if Add later grows the
			// collection, it goes on walking the old array.
			return new SubsOpcGroupEnumerator(data);
		}
	}

	/// <summary>
	/// Summary description for SubsOpcGroupEnumerator.
	/// </summary>
	public class SubsOpcGroupEnumerator : IEnumerator
	{
		SubsOpcGroup[] items; 
		int pos = -1;

		// constructor
		internal SubsOpcGroupEnumerator (SubsOpcGroup[] data)
		{
			lock(this)
			{
				items = data;
			}
		}

		public object Current
		{
			get {return items[pos];}
		}

		public void Reset ()
		{
			pos=-1;
		}

		public bool MoveNext() 
		{
			pos++;
			if(pos >= items.Length)
			{
				return false;
			}
			while(items[pos] == null)
			{				
				pos++;
				if(pos >= items.Length)
				{
					return false;
				}
			}
			return true; 
		} 
	}
}
