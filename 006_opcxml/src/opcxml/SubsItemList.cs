/*
 * Tracks subscriptions, each with its handles, ping settings and list of update items, in a
 * collection whose operations are guarded by one mutex. FindHandle looks a subscription up by
 * handle and, on a match, refills its ping countdown from the client ping rate.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using OPCDA.NET;


namespace opcxml
{
	internal class SubsItemList
	{
		internal UpdItem[] ItemDef;
	}

	internal class SubsItemListArr
	{
        internal string ClientRequestHandle;
        internal string SubscriptionHandle;
		internal int ClientPingRate;
		internal int PingCtr;
        internal SubsItemList ItemLists; 
	}

	internal class ClientItemListCollection : System.Collections.CollectionBase
	{
		System.Threading.Mutex mtx = new System.Threading.Mutex();

		/// <summary>
		/// Lock and UnLock must be paired on the same thread, since a Mutex can only be released by
		/// the thread that holds it; a holding thread may lock again.
		/// </summary>
		internal void Lock()
		{
			mtx.WaitOne();
		}

		internal void UnLock()
		{
			mtx.ReleaseMutex();
		}

		internal void Add (SubsItemListArr aSubsILArr)
		{
			Lock();
			List.Add (aSubsILArr);
			UnLock();
		}

		internal void Remove (SubsItemListArr aSubsILArr)
		{
			Lock();
			List.Remove (aSubsILArr);
			UnLock();
		}

		internal SubsItemListArr Item (int Index)
		{
			Lock();
			SubsItemListArr aSubsILArr = (SubsItemListArr) List[Index];			
			UnLock();
			return aSubsILArr;
		}

		internal int Index (SubsItemListArr item)
		{
			Lock();
			int ret = List.IndexOf (item);
			UnLock(); 
			return ret;
		}

		internal SubsItemListArr FindHandle(String sHnd)
		{
			Lock();
			IEnumerator pEnum = GetEnumerator();
			SubsItemListArr aSubsILArr = null;

			while (pEnum.MoveNext())
			{
				aSubsILArr = (SubsItemListArr)pEnum.Current;
				if (aSubsILArr == null)
				{
					break;
				}
				if (aSubsILArr.SubscriptionHandle.Equals(sHnd))
				{
					// The countdown is the ping rate divided by 1000, with at least 2: a rate of
					// 5000 gives 5, and 1500 gives 1, raised to 2.
					aSubsILArr.PingCtr = aSubsILArr.ClientPingRate/1000;
					if (aSubsILArr.PingCtr < 2) aSubsILArr.PingCtr = 2;
					UnLock();
					return aSubsILArr;
				}
			}
			UnLock();
			return null;
		}
	}
}
