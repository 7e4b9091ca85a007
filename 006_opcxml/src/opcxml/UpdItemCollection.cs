/*
 * Holds update items in a slot array that starts at 50 and grows by 50 when full. Removal nulls a
 * slot instead of shifting, so indexes returned by Add stay tied to their items, and Add reuses
 * the first null slot. Count tracks filled slots while Length is the array capacity; the
 * enumerator returns only non-null slots.
 */
using System;
using OPCDA.NET; 
using System.Collections;

namespace opcxml
{
	/// <summary>
	/// Summary description for UpdItemCollection.
	/// </summary>
	internal class UpdItemCollection
	{
		protected int SizeInc = 50;
		protected UpdItem[] data = new UpdItem[50];
		protected int cnt = 0;

		internal int Count
		{
			get {return cnt;}
		}

		internal int Length
		{
			get {return data.Length;}
		}

		internal void Clear()
		{
			// An array grown past 50 is replaced by a new one of 50; otherwise the existing slots
			// are nulled in place.
			cnt = 0;
			if (data.Length > SizeInc)
			{
				data = new UpdItem[SizeInc];
			}
			else
				lock(this)
				{
					for (int i = 0; i < data.Length; i++)
					{
						data[i] = null; 
					}
				}
		}

		internal int Add(UpdItem item) 
		{
			lock(this)
			{
				int len = data.Length;
				int i;
				for (i = 0; i < len; i++)
				{
					if (data[i] == null)
					{
						data[i] = item;
						cnt++;
						return i;					
					}
				}
				UpdItem[] tmp = new UpdItem[len + SizeInc]; 
				data.CopyTo (tmp, 0); 
				tmp[len] = item;
				cnt++;
				data = tmp;
				return len;
			}
		}

		internal void Remove (UpdItem item)
		{
			lock(this)
			{
				for (int i = 0; i < data.Length; i++)
				{
					if (data[i] == item)
					{
						data[i] = null;
						cnt--;
						return;
					}
				}
			}
		}

		internal void RemoveAt(int index) 
		{
			if (data[index] != null)
			{
				data[index] = null;
				cnt--;
			}
		}

		internal UpdItem Item (int Index)
		{
			return data[Index]; 
		}

		internal int Index (UpdItem item)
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

		/// <summary>
		/// Iterates the array as it is now; a later grow in Add is not seen by this enumerator.
		/// </summary>
		internal IEnumerator GetEnumerator ()
		{
			return new UpdItemListEnumerator(data);
		}
	}

	internal class UpdItemListEnumerator : IEnumerator
	{
		UpdItem[] items; 
		int pos = -1;
		// constructor
		internal UpdItemListEnumerator (UpdItem[] data)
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
			// Skips null slots left by Remove, so an array with no items yields nothing.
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
