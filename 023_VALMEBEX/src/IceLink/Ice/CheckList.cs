using System;
using System.Text;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Ice {
	/// <summary>
	/// Defines a CheckList for ICE.
	/// </summary>
	internal class CheckList {

		#region Fields

		private object _Lock;
		private List<CandidatePair> _TriggeredCheckList = new List<CandidatePair>();
		private List<CandidatePair> _OrdinaryCheckList = new List<CandidatePair>();
		private Dictionary<string, CandidatePair> _OrdinaryCheckListHash = new Dictionary<string, CandidatePair>();
		private Dictionary<string, CandidatePair> _WaitingForPermissionRequestResponseHash = new Dictionary<string, CandidatePair>();

		#endregion

		#region Constructors

		/// <summary>
		/// Constructor.
		/// </summary>
		public CheckList(object lockObject) {
			_Lock = lockObject;
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets all the candidate pairs.
		/// </summary>
		public CandidatePair[] CandidatePairs {
			get {
				List<CandidatePair> orderedCandidatePairs = new List<CandidatePair>();

				lock (_Lock) {
					// Ordinary pairs come first in priority order. Triggered pairs and
					// permission-awaiting pairs follow only if no ordinary entry has the same key
					// string.
					orderedCandidatePairs.AddRange(_OrdinaryCheckList);

					foreach (CandidatePair pair in _TriggeredCheckList) {
						string pairStr = pair.ToString();
						if (!_OrdinaryCheckListHash.ContainsKey(pairStr)) {
							orderedCandidatePairs.Add(pair);
						}
					}

					foreach (CandidatePair pair in _WaitingForPermissionRequestResponseHash.Values) {
						string pairStr = pair.ToString();
						if (!_OrdinaryCheckListHash.ContainsKey(pairStr)) {
							orderedCandidatePairs.Add(pair);
						}
					}
				}

				return orderedCandidatePairs.ToArray();
			}
		}

		#region Methods

		/// <summary>
		/// Clears this instance.
		/// </summary>
		public void Clear() {
			// Each pair is stopped before its collection is cleared, so no checks or permission
			// requests keep running for pairs no longer tracked.
			lock (_Lock) {
				foreach (CandidatePair pair in _TriggeredCheckList) {
					pair.Stop();
				}
				_TriggeredCheckList.Clear();

				foreach (CandidatePair pair in _OrdinaryCheckList) {
					pair.Stop();
				}
				_OrdinaryCheckList.Clear();
				_OrdinaryCheckListHash.Clear();

				foreach (CandidatePair pair in _WaitingForPermissionRequestResponseHash.Values) {
					pair.Stop();
				}
				_WaitingForPermissionRequestResponseHash.Clear();
			}
		}

		/// <summary>
		/// Gets the next waiting candidate pair ready to be processed in the triggered
		/// list or on the ordinary list.
		/// </summary>
		/// <returns>Returns the next waiting candidate pair to be processed.</returns>
		public CandidatePair GetWaitingCandidatePair() {
			CandidatePair pair = null;

			//look through the triggered check list for waiting pairs
			int i = 0;
			bool found = false;
			lock (_Lock) {
				List<CandidatePair> orderedCandidatePairs = new List<CandidatePair>();
				// Each entry scanned, up to and including the first Waiting one, is removed from
				// the triggered list, and entries after it stay. Pairs in other states are dropped
				// from the queue, and a Waiting pair is handed out once per queuing.
				for (; i < _TriggeredCheckList.Count && !found; i++) {
					if (_TriggeredCheckList[i].State == CandidatePairState.Waiting) {
						pair = _TriggeredCheckList[i];
						orderedCandidatePairs.Add(pair);
						found = true;
					}
					else {
						CandidatePair remove = _TriggeredCheckList[i];
						orderedCandidatePairs.Add(remove);
					}
				}
				foreach (CandidatePair cp in orderedCandidatePairs) {
					_TriggeredCheckList.Remove(cp);
				}
			}
		  
			//if no waiting pairs are found on the triggered list, search the ordinary list
			if (!found) {
				lock (_Lock) {
					// The ordinary list is not consumed. The first Waiting pair in priority order
					// is returned but stays listed, so the caller must move it out of Waiting or
					// it will be returned again.
					for (i = 0; i < _OrdinaryCheckList.Count && !found; i++) {
						if (_OrdinaryCheckList[i].State == CandidatePairState.Waiting) {
							found = true;
							pair = _OrdinaryCheckList[i];
						}
					}
				}
			}

			return pair;
		}

		/// <summary>
		/// Gets whether all candidate pairs are checked and have completed.
		/// </summary>
		public bool AllCandidatePairsCompletedAndAtLeastOneSucceeded {
			get {
				bool allChecked = true;
				bool atLeastOneSucceeded = false;
				// Any pair still awaiting relay permission makes this false, whatever the ordinary
				// pairs' states. An empty ordinary list also gives false, since nothing succeeded.
				if (_WaitingForPermissionRequestResponseHash.Count > 0) {
					return false;
				}
				lock (_Lock) {
					foreach (CandidatePair cp in _OrdinaryCheckList) {
						allChecked = (allChecked && (cp.State == CandidatePairState.Succeeded || cp.State == CandidatePairState.Failed || cp.State == CandidatePairState.Closed));
						atLeastOneSucceeded = atLeastOneSucceeded || (cp.State == CandidatePairState.Succeeded);
					}
				}
				return (allChecked && atLeastOneSucceeded);
			}
		}

		#region Triggered Checks

		#region Original Relayed Candidates

		/// <summary>
		/// This will add a triggered check on the original relay.  In this version, we will connect a permission
		/// object between the relayed initial local candidate and the checklist pair.  The permission object is
		/// responsible for sending the CreatePermissionRequest (skipping duplicate requests), and when it receives
		/// it's response, it's going to execute the OnSuccessAction.  In this case, we want to add the pair to the
		/// ordinary CheckList so that you only send connection checks AFTER you receive the original relay's response
		/// </summary>
		internal bool ProcessGotOriginalRelayPermission(CandidatePair pair) {
			bool result = false;
			lock (_Lock) {
				// Only a pair still New is moved into the ordinary list. In every state the pair
				// leaves the awaiting set, and its callback is cleared so it does not run again.
				if (pair.State == CandidatePairState.New) {
					result = AddToOrdinaryCheckList(pair);
				}
				string pairStr = pair.ToString();
				_WaitingForPermissionRequestResponseHash.Remove(pairStr);
			}
			pair.OnOriginalRelayPermissionsObtained = null;
			return result;
		}

		#endregion

		#endregion

		/// <summary>
		/// Returns whether all connection checks have been completed and none succeeded.
		/// </summary>
		public bool ConnectivityChecksCompletedAndNoneSucceeded {
			get {
				lock (_Lock) {
					foreach (CandidatePair cp in _OrdinaryCheckList) {
						if (cp.State == CandidatePairState.InProgress || cp.State == CandidatePairState.Succeeded ||
							cp.State == CandidatePairState.Waiting || cp.State == CandidatePairState.New) {
							return false;
						}
					}
					return true;
				}
			}
		}

		/// <summary>
		/// Returns whether any connection checks are either in progress or waiting.
		/// </summary>
		public bool ConnectivityChecksNotCompleted {
			get {
				lock (_Lock) {
					foreach (CandidatePair cp in _OrdinaryCheckList) {
						if (cp.State == CandidatePairState.InProgress ||
							cp.State == CandidatePairState.Waiting ||
							cp.State == CandidatePairState.New) {
							return true;
						}
					}
					return false;
				}
			}
		}

		/// <summary>
		/// Gets whether at least one candidate pair was successfully connected with.
		/// </summary>
		public bool AtLeastOneCandidatePairSucceeded {
			get {
				lock (_Lock) {
					foreach (CandidatePair cp in _OrdinaryCheckList) {
						if (cp.State == CandidatePairState.Succeeded) {
							return true;
						}
					}
					return false;
				}
			}
		}

		/// <summary>
		/// Generates a triggered check of the pair.
		/// </summary>
		/// <param name="pair">Pair to check.</param>
		/// <param name="existing">Is the pair already in the checklist?</param>
		public void AddToTriggeredCheckList(CandidatePair pair, bool existing) {
			if (existing) {
				
				// A New pair here was being held for relay permission. It is promoted to the
				// ordinary list now rather than waiting for the permission response.
				if (pair.State == CandidatePairState.New) {
					pair.OnOriginalRelayPermissionsObtained = null;
					pair.AwaitingOriginalRelayPermissions = false;
					AddToOrdinaryCheckList(pair);
					lock (_Lock) {
						string pairStr = pair.ToString();
						_WaitingForPermissionRequestResponseHash.Remove(pairStr);
					}
				}
				
				if (pair.State == CandidatePairState.Waiting) {
					lock (_Lock) {
						if (!_TriggeredCheckList.Contains(pair)) {
							_TriggeredCheckList.Add(pair);
						}
					}
				}
				else if (pair.State == CandidatePairState.InProgress) {
					//Cancel the connectivity check request
					pair.CancelConnectivityCheck();
					lock (_Lock) {
						if (!_TriggeredCheckList.Contains(pair)) {
							_TriggeredCheckList.Add(pair);
						}
					}
					pair.State = CandidatePairState.Waiting;
				}
				else if (pair.State == CandidatePairState.Failed) {
					lock (_Lock) {
						if (!_TriggeredCheckList.Contains(pair)) {
							_TriggeredCheckList.Add(pair);
						}
					}
					pair.State = CandidatePairState.Waiting;
				}
			}
			else {
				// A pair that already succeeded gets no triggered check. A relayed local candidate
				// needs relay permission before checks, so its requests start first.
				if (pair.State != CandidatePairState.Succeeded) {
					//If the local candidate is relayed, start relay permission requests
					if (pair.Local.Type == CandidateType.Relayed) {
						pair.StartPermissionRequests();
					}
					lock (_Lock) {
						if (!_TriggeredCheckList.Contains(pair)) {
							_TriggeredCheckList.Add(pair);
						}
					}
					pair.AwaitingOriginalRelayPermissions = false;
					AddToOrdinaryCheckList(pair);
				}
			}
		}

		/// <summary>
		/// Adds a candidate pair to a list of pairs that are awaiting permission from a newly added
		/// remote relayed candidate.
		/// </summary>
		/// <param name="candidatePair">Pair that is awaiting for the remote candidate to request 
		/// permissions from the original relay</param>
		internal void AddToAwaitingOriginalRelayPermissionsList(CandidatePair candidatePair) {
			lock (_Lock) {
				CandidatePair pair = null;
				string pairStr = candidatePair.ToString();
				// Entries are keyed by the pair string. A second, distinct instance for the same
				// key is stopped, and permission requests start only for the first.
				if (_WaitingForPermissionRequestResponseHash.TryGetValue(pairStr, out pair)) {
					if (candidatePair != pair) {
						candidatePair.Stop();
					}
				}
				else {
					_WaitingForPermissionRequestResponseHash[pairStr] = candidatePair;
					candidatePair.StartPermissionRequests();
				}
			}
		}

		/// <summary>
		/// Adds a candidate pair to the ordinary check list in the CheckList in order of priority.
		/// </summary>
		/// <param name="candidatePair">Candidate pair to add.</param>
		/// <returns>Returns true if the pair was added, false if it wasn't, i.e. closed pair.</returns>
		public bool AddToOrdinaryCheckList(CandidatePair candidatePair) {

			if (candidatePair.Local.Type == CandidateType.ServerReflexive) {
				// Server-reflexive local candidates are swapped for their host base before the key
				// string is built. A reflexive pair and its host pair therefore share one entry in
				// the hash and the list.
				candidatePair.Local = ((LocalReflexiveCandidate)candidatePair.Local).LocalHostBaseCandidate;
			}
			// this section is related to handling checks that are supplied across many
			// CreateConnectionRequests, useful for true trickle ice
			CandidatePair _cp = null;
			string pairStr = candidatePair.ToString();
			// A different instance with the same key string is resolved here. A closed or failed
			// entry is dropped from the list and replaced. A live entry wins, and the newcomer is
			// stopped and false is returned.
			lock (_Lock) {
			if (_OrdinaryCheckListHash.TryGetValue(pairStr, out _cp)) {
				if (_cp != candidatePair) {
					// if we already added this same pair to the checklist
					// if the current pair is closed or failed, 
					if (_cp.State == CandidatePairState.Closed || _cp.State == CandidatePairState.Failed) {
						_OrdinaryCheckList.Remove(_cp);
					}
					else {
						candidatePair.Stop();
						return false;
					}
				}
			}
			
			bool success = false;
			int i = 0;

			lock (_Lock) {
				while (!success && i < _OrdinaryCheckList.Count) {
					// The list is kept in descending priority. The new pair goes before the first
					// entry whose priority is not higher, so among equal priorities the newest
					// comes first. Example: 90, 50, 10 plus a new 50 gives 90, 50 (new), 50, 10.
					if (_OrdinaryCheckList[i].Priority <= candidatePair.Priority) {
						if (!_OrdinaryCheckList.Contains(candidatePair)) {
							_OrdinaryCheckList.Insert(i, candidatePair);
						}
						success = true;
					}
					else {
						i++;
					}
				}

				if (!success) {
					if (!_OrdinaryCheckList.Contains(candidatePair)) {
						_OrdinaryCheckList.Add(candidatePair);
					}
				}

				// Every pair reaching this point is set to Waiting, even one already listed, so it
				// becomes eligible for GetWaitingCandidatePair again.
				candidatePair.State = CandidatePairState.Waiting;

				_OrdinaryCheckListHash[pairStr] = candidatePair;
			}
			}

			return true;
		}

		/// <summary>
		/// Finds a matching local candidate.
		/// </summary>
		/// <param name="ipAddress">IP address to match.</param>
		/// <param name="port">Port number to match.</param>
		/// <returns>Returns the matching candidate, or null if not found.</returns>
		internal Candidate FindMatchingLocalCandidate(string ipAddress, int port) {
			lock (_Lock) {
				foreach (CandidatePair cp in _OrdinaryCheckList) {
					if ((cp.Local.IPAddress == ipAddress) && cp.Local.Port == port)
						return cp.Local;
				}
			}
			// Awaiting-permission pairs are searched only after the ordinary list, so an ordinary
			// pair's local candidate wins when both match.
			lock (_Lock) {
				foreach (CandidatePair cp in _WaitingForPermissionRequestResponseHash.Values) {
					if ((cp.Local.IPAddress == ipAddress) && cp.Local.Port == port)
						return cp.Local;
				}
			}
			return null;
		}

		/// <summary>
		/// Finds a matching candidate pair.
		/// </summary>
		/// <param name="local">Local candidate to match.</param>
		/// <param name="remote">Remote candidate to match.</param>
		/// <returns>Returns the matching candidate pair, or null if not found.</returns>
		public CandidatePair FindMatchingCandidatePair(Candidate local, Candidate remote) {
			CandidatePair chosenCP = null;
			lock (_Lock) {
				// The lookup builds the same key string used on insertion, so a match needs local
				// and remote to render identically.
				string pairStr = CandidatePair.ToString(local, remote);
				if (_OrdinaryCheckListHash.TryGetValue(pairStr, out chosenCP) ||
					_WaitingForPermissionRequestResponseHash.TryGetValue(pairStr, out chosenCP)) {
					return chosenCP;
				}
			}
			return chosenCP;
		}

		/// <summary>
		/// Find matching candidate pair.
		/// </summary>
		/// <param name="cp">Candidate pair to match.</param>
		/// <returns>Candidate pair, or null if not found.</returns>
		public CandidatePair FindMatchingCandidatePair(CandidatePair cp) {
			Candidate local = cp.Local;
			Candidate remote = cp.Remote;
			return FindMatchingCandidatePair(local, remote);
		}

		#endregion
		#endregion

		/// <summary>
		/// Generates a string of all ordered candidate pairs.
		/// </summary>
		/// <returns>Generated string.</returns>
		public override string ToString() {
			StringBuilder sb = new StringBuilder();
			lock (_Lock) {
				foreach (CandidatePair cp in _OrdinaryCheckList) {
					sb.Append(cp.ToString() + "\n");
				}
				foreach (CandidatePair cp in _WaitingForPermissionRequestResponseHash.Values) {
					sb.Append(cp.ToString() + "\n");
				}
			}
			// The trailing newline is trimmed; with no pairs the result is an empty string.
			return sb.ToString().TrimEnd('\n');
		}
	}
}
