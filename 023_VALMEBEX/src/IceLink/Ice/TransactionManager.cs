/*
 * Tracks outstanding ICE request transactions, both ones retransmitted through a Scheduler
 * (ScheduledItem whose State is a SendMessageArgs) and plain SendMessageArgs ones. Each kind is
 * indexed two ways: by the Base64 text of the message TransactionId, and by a bucket keyed on the
 * caller's GetHashCode as a string. AddTransaction fills both indexes, TryTriggerOnResponse looks
 * up a response's key and runs the request's OnResponse callback, and the Remove overloads clear
 * single transactions or a whole caller. All four dictionaries are guarded by the lock object
 * passed in, and static helpers turn timestamps into instantaneous and smoothed round trip times.
 */
using System;
using System.Collections.Generic;
using VALMEBEX;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Ice;
using VALMEBEX.IceLink.Stun;

namespace VALMEBEX.IceLink.Ice
{
	internal class TransactionManager
	{
		/// <summary>
		/// The lock object comes from outside, so any other code locking the same object is
		/// serialized with every dictionary change made here.
		/// </summary>
		public TransactionManager(object lockObject, Scheduler scheduler)
		{
			_Lock = lockObject;
			_Scheduler = scheduler;
		}
		
		public void Start()
		{
			_Scheduler.Start();
		}

		/// <summary>
		/// Removes one transaction for a caller; the key is the Base64 transaction ID returned by
		/// AddTransaction.
		/// </summary>
		public void Remove(string transactionId, object caller)
		{
			lock (_Lock)
			{
				SendMessageArgs sendMessageArgs = null;
				int hash = caller.GetHashCode();
				string key = hash.ToString();
				List<ScheduledItem> scheduledItemCollectionForCaller;
				if (this._ScheduledItemsByCallerHash.TryGetValue(key, out scheduledItemCollectionForCaller) && scheduledItemCollectionForCaller != null)
				{
					ScheduledItem scheduledItem = null;
					if (this._ScheduledItemsByTransactionKey.TryGetValue(transactionId, out scheduledItem))
					{
						// The scheduled item is taken out of both the caller's bucket and the
						// Scheduler, so it stops firing; this happens only when the caller has a
						// bucket.
						scheduledItemCollectionForCaller.Remove(scheduledItem);
						_Scheduler.Remove(scheduledItem);
					}
                    if (scheduledItemCollectionForCaller.Count < 1)
                    {
                        this._ScheduledItemsByCallerHash.Remove(key);
                    }
				}
                else
                {
                    // Reached when no bucket exists (a no-op) or the bucket value is null, which
                    // drops that null entry.
                    this._ScheduledItemsByCallerHash.Remove(key);
                }

				List<SendMessageArgs> sendMessageArgsCollectionForCaller;
				if (this._SendMessageArgsByCallerHash.TryGetValue(key, out sendMessageArgsCollectionForCaller) && sendMessageArgsCollectionForCaller != null)
				{
					if (this._SendMessageArgsByTransactionKey.TryGetValue(transactionId, out sendMessageArgs))
					{
						sendMessageArgsCollectionForCaller.Remove(sendMessageArgs);
					}
                    if (sendMessageArgsCollectionForCaller.Count < 1)
                    {
                        this._SendMessageArgsByCallerHash.Remove(key);
                    }
				}
                else
                {
                    this._SendMessageArgsByCallerHash.Remove(key);
                }

				// The transaction-key entries are removed even when the caller had no bucket, so a
				// later TryTriggerOnResponse for this key returns false.
				this._ScheduledItemsByTransactionKey.Remove(transactionId);
				this._SendMessageArgsByTransactionKey.Remove(transactionId);
			}
		}

		/// <summary>
		/// Derives the transaction key from the item's SendMessageArgs message; a null item,
		/// caller, state, message or TransactionId makes this do nothing.
		/// </summary>
		public void Remove(ScheduledItem item, object caller)
		{
			if (item != null && caller != null)
			{
				SendMessageArgs itemState = ((SendMessageArgs)item.State);
				Message message = (null == itemState) ? null : itemState.Message;
				DataBuffer transactionId = (null == message) ? null : message.TransactionId;
				if (null != transactionId)
				{
					string transactionKey = Base64.EncodeBuffer(transactionId);
					this.Remove(transactionKey, caller);
				}
			}
		}

		/// <summary>
		/// Prefers the SendMessageArgs held in a scheduled item's State and falls back to the
		/// passive map. Only the lookup runs under the lock; the callback runs after it is
		/// released, so OnResponse may call back into this manager. The transaction stays
		/// registered. For a passive transaction successArgs.Item is set to null.
		/// </summary>
		public bool TryTriggerOnResponse(string key, SendRequestSuccessArgs successArgs)
		{
			ScheduledItem scheduledItem = null;
			SendMessageArgs sendMessageArg = null;
			lock (_Lock)
			{
				_ScheduledItemsByTransactionKey.TryGetValue(key, out scheduledItem);
				if (null != scheduledItem)
				{				
					sendMessageArg = ((SendMessageArgs) scheduledItem.State);
				}
				if (null == sendMessageArg)
				{					
					this._SendMessageArgsByTransactionKey.TryGetValue(key, out sendMessageArg);					
				}
			}

			if (null == sendMessageArg)
			{				
				return false;
			}

			Action1<SendRequestSuccessArgs> onResponse = sendMessageArg.OnResponse;
			if (onResponse != null)
			{
				successArgs.Item = scheduledItem;
				successArgs.RequestDispatchTimestamp = sendMessageArg.DispatchTimestamp;
				onResponse(successArgs);
			}
			// True means the key was known, even when OnResponse is null and nothing was called.
			return true;
		}

		/// <summary>
		/// Cancels every transaction of the caller: scheduled items leave the Scheduler, their
		/// transaction-key entries are dropped, and both buckets are cleared and removed. Callers
		/// with equal hash codes share one bucket, so all of them are affected.
		/// </summary>
		public void Remove(object caller)
		{
			List<ScheduledItem> scheduledItemCollectionForCaller;
            List<SendMessageArgs> sendMessageArgsCollectionForCaller;
            lock (_Lock)
			{
				int hash = caller.GetHashCode();
				string key = hash.ToString();
				if (this._ScheduledItemsByCallerHash.TryGetValue(key, out scheduledItemCollectionForCaller))
				{
					if (scheduledItemCollectionForCaller != null)
					{
						foreach (ScheduledItem item in scheduledItemCollectionForCaller)
						{
							_Scheduler.Remove(item);
							// Each item's State must be a SendMessageArgs with a message, as
							// AddTransaction requires.
							string itemTransactionKey = Base64.EncodeBuffer(((SendMessageArgs)item.State).Message.TransactionId);
							this._ScheduledItemsByTransactionKey.Remove(itemTransactionKey);
						}
					}
					scheduledItemCollectionForCaller.Clear();
				}
				
				if (this._SendMessageArgsByCallerHash.TryGetValue(key, out sendMessageArgsCollectionForCaller))
				{
                    if (sendMessageArgsCollectionForCaller != null)
					{
						foreach (SendMessageArgs sendMessageArgs in sendMessageArgsCollectionForCaller)							
						{
							string itemTransactionKey = Base64.EncodeBuffer(sendMessageArgs.Message.TransactionId);
							this._SendMessageArgsByTransactionKey.Remove(itemTransactionKey);
						}
					}
					sendMessageArgsCollectionForCaller.Clear();
				}

				this._ScheduledItemsByCallerHash.Remove(key);
				this._SendMessageArgsByCallerHash.Remove(key);
			}
		}

		/// <summary>
		/// True if either bucket for the caller's hash holds at least one entry.
		/// </summary>
		public bool HasActiveTransactions(object caller)
		{
			lock (_Lock)
			{
				int hash = caller.GetHashCode();
				string key = hash.ToString();
				List<ScheduledItem> scheduledItemCollectionForCaller = null;
				List<SendMessageArgs> sendMessageArgsCollectionForCaller = null;
				if ((this._ScheduledItemsByCallerHash.TryGetValue(key, out scheduledItemCollectionForCaller)) && (scheduledItemCollectionForCaller.Count > 0))
				{
					return true;
				}
				if ((this._SendMessageArgsByCallerHash.TryGetValue(key, out sendMessageArgsCollectionForCaller)) && (sendMessageArgsCollectionForCaller.Count > 0))
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Returns a copy, so later changes to the bucket don't alter it; null when there is no
		/// bucket or it is empty.
		/// </summary>
		public ScheduledItem[] ScheduledItemsForCaller(object caller)
		{
			lock (_Lock)
			{
				int hash = caller.GetHashCode();
				string key = hash.ToString();
				List<ScheduledItem> scheduledItemCollectionForCaller = null;
				this._ScheduledItemsByCallerHash.TryGetValue(key, out scheduledItemCollectionForCaller);
				if (null != scheduledItemCollectionForCaller && scheduledItemCollectionForCaller.Count > 0)
				{
					return scheduledItemCollectionForCaller.ToArray();
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Unlike ScheduledItemsForCaller, an existing empty bucket gives an empty array rather
		/// than null.
		/// </summary>
		public SendMessageArgs[] SendMessageArgsForCaller(object caller)
		{
			lock (_Lock)
			{
				int hash = caller.GetHashCode();
				string key = hash.ToString();
				List<SendMessageArgs> sendMessageArgsCollectionForCaller = null;
				if (this._SendMessageArgsByCallerHash.TryGetValue(key, out sendMessageArgsCollectionForCaller) && null != sendMessageArgsCollectionForCaller)
				{
					return sendMessageArgsCollectionForCaller.ToArray();
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Registers a passive transaction and returns its key for later Remove or
		/// TryTriggerOnResponse calls. A repeated transaction ID overwrites the key entry but adds
		/// a second list element.
		/// </summary>
		internal string AddTransaction(SendMessageArgs args, object caller)
		{
			string transactionKey = Base64.EncodeBuffer(args.Message.TransactionId);
			int hash = caller.GetHashCode();
			string key = hash.ToString();
			List<SendMessageArgs> sendMessageArgsCollectionForCaller = null;

			lock (_Lock)
			{
				if (this._SendMessageArgsByCallerHash.TryGetValue(key, out sendMessageArgsCollectionForCaller))
				{
					sendMessageArgsCollectionForCaller.Add(args);
				}
				else
				{
					this._SendMessageArgsByCallerHash[key] = new List<SendMessageArgs> { args };
				}
				this._SendMessageArgsByTransactionKey[transactionKey] = args;
			}

			return transactionKey;
		}

		/// <summary>
		/// Registers a retransmitted transaction; item.State must be a SendMessageArgs with a
		/// message.
		/// </summary>
		internal string AddTransaction(ScheduledItem item, object caller)
		{
			string transactionKey = Base64.EncodeBuffer(((SendMessageArgs)item.State).Message.TransactionId);
			int hash = caller.GetHashCode();
			string key = hash.ToString();
			List<ScheduledItem> scheduledItemCollectionForCaller = null;

			lock (_Lock)
			{
				if (this._ScheduledItemsByCallerHash.TryGetValue(key, out scheduledItemCollectionForCaller))
				{
					scheduledItemCollectionForCaller.Add(item);
				}
				else
				{
					this._ScheduledItemsByCallerHash[key] = new List<ScheduledItem> { item };
				}
				this._ScheduledItemsByTransactionKey[transactionKey] = item;
			}

			// The item is handed to the Scheduler after the lock is released.
			_Scheduler.Add(item);
			return transactionKey;
		}

		/// <summary>
		/// Exponential smoothing with weight 0.8 on the old value; -1 means no prior value, so the
		/// first sample is returned as is. Example: old 100, new 200 gives 80 + 40 = 120. The float
		/// result is truncated toward zero by the cast.
		/// </summary>
		internal static int CalculateSmoothedRtt(int instantaneousRtt, int currentSmoothedRtt)
		{
			if (currentSmoothedRtt == -1)
			{
				currentSmoothedRtt = instantaneousRtt;
			}

			return (int)((currentSmoothedRtt * TransactionManager._RttSmoothingFactor) + (instantaneousRtt * (1 - TransactionManager._RttSmoothingFactor)));
		}

		/// <summary>
		/// Returns the elapsed time since the request went out, in currentTime's unit, or -1 when
		/// it can't be found.
		/// </summary>
		internal static int CalculateInstantaneousRtt(bool active, SendRequestSuccessArgs args, bool useRequestVersions, long currentTime)
		{
			if (active)
			{
				return TransactionManager.CalculateInstantaneousRttActiveTransactions(args, useRequestVersions, currentTime);
			}
			else
			{
				return TransactionManager.CalculateInstantaneousRttPassiveTransactions(args, currentTime);
			}
		}

		/// <summary>
		/// With useRequestVersions, the send time of the attempt named by the response's transmit
		/// counter is used, so a reply is matched to the retransmission that caused it. This needs
		/// both a counter and RecordDetailedInvocationTimes; otherwise -1 comes back without a log.
		/// Without useRequestVersions, the last invocation time is used.
		/// </summary>
		private static int CalculateInstantaneousRttActiveTransactions(SendRequestSuccessArgs args, bool useRequestVersions, long currentTime)
		{
			ScheduledItem scheduledItem = args.Item;
			TransactionTransmitCounterAttribute transactionTransmitCounter = args.Response.GetTransactionTransmitCounter();
			long transactionExecutionTime = ScheduledItem.Unset;
			bool gotExecutionTime = false;
			bool transactionExecutionTimeIsUnset = (transactionExecutionTime == ScheduledItem.Unset);

			if ((transactionTransmitCounter != null) && (useRequestVersions == true))
			{
				int numberOfRequests = transactionTransmitCounter.NumRequests;
				if (scheduledItem.RecordDetailedInvocationTimes)
				{
					try
					{
						transactionExecutionTime = scheduledItem.GetInvocationTime(numberOfRequests);
					}
					catch (Exception ex)
					{
						// A failure to read the attempt's time is logged and treated as unset,
						// giving -1.
						_Log.Error(string.Format("Could not obtain transaction execution time for scheduled item {0} attempt {1}:  {2}.", scheduledItem.Id, numberOfRequests.ToString(), ex.ToString()));
						transactionExecutionTime = ScheduledItem.Unset;
					}

					transactionExecutionTimeIsUnset = transactionExecutionTime == ScheduledItem.Unset;
					if (!transactionExecutionTimeIsUnset)
					{
						gotExecutionTime = true;
					}
				}
			}
			else if (useRequestVersions == false)
			{
				gotExecutionTime = true;
				transactionExecutionTime = scheduledItem.LastInvocationTime;
				transactionExecutionTimeIsUnset = transactionExecutionTime == ScheduledItem.Unset;
			}

			if (gotExecutionTime)
			{
				if (transactionExecutionTimeIsUnset == false)
				{
					long instantaneousRttTicks = currentTime - transactionExecutionTime;
					// A zero or negative difference yields -1, not 0.
					if (instantaneousRttTicks > 0)
					{
						int instantaneousRttMilliseconds = (int)(instantaneousRttTicks);
						return instantaneousRttMilliseconds;
					}
				}
				else
				{
					_Log.Error("ICE Transaction Manager: departure time is not set for a ScheduledItem. Cannot calculate round trip time for a candidate pair.");					
				}
			}
			return -1;
		}

		/// <summary>
		/// Uses the dispatch timestamp copied in by TryTriggerOnResponse. A timestamp of zero or
		/// less counts as unset. A difference of exactly zero is accepted here and returns 0.
		/// </summary>
		private static int CalculateInstantaneousRttPassiveTransactions(SendRequestSuccessArgs args, long currentTime)
		{
			long sendMessageArgsDispatchTimestamp = args.RequestDispatchTimestamp;
			if (sendMessageArgsDispatchTimestamp > 0)
			{
				long instantaneousRttTicks = currentTime - sendMessageArgsDispatchTimestamp;
				if (instantaneousRttTicks >= 0)
				{
					int instantaneousRttMilliseconds = (int)(instantaneousRttTicks);
					return instantaneousRttMilliseconds;
				}
				else
				{
					_Log.Error("ICE Transaction Manager: invalid round trip time. Cannot calculate round trip time for a candidate pair.");
				}
			}
			else
			{
				_Log.Error("ICE Transaction Manager: departure time is not set for SendMessageArgs. Cannot calculate round trip time for a candidate pair.");
			}

			return -1;
		}

		private static ILog _Log = Log.GetLogger(typeof(TransactionManager));
		private Scheduler _Scheduler;
		private Object _Lock;
		/// <summary>
		/// Weight given to the previous smoothed value; 1 minus this goes to the new sample.
		/// </summary>
		private const float _RttSmoothingFactor = .8f;

		//maps a given assigned request transaction ID (which was sent) to its ScheduledItem, for active transactions
		private Dictionary<string, ScheduledItem> _ScheduledItemsByTransactionKey = new Dictionary<string, ScheduledItem>();

		//simple sorting of request transaction IDs into "buckets" based on an object hashcode
		//this facilitates easy removal of all transactions for a given hashcode
		private Dictionary<string, List<ScheduledItem>> _ScheduledItemsByCallerHash = new Dictionary<string, List<ScheduledItem>>();

		//maps a given assigned request transaction ID (which was sent) to its SendMessageArgs, for both active and passive transactions
		private Dictionary<string, SendMessageArgs> _SendMessageArgsByTransactionKey = new Dictionary<string, SendMessageArgs>();

		//simple sorting of request transaction IDs into "buckets" based on an object hashcode
		//this facilitates easy removal of all transactions for a given hashcode
		private Dictionary<string, List<SendMessageArgs>> _SendMessageArgsByCallerHash = new Dictionary<string, List<SendMessageArgs>>();
	}
}
