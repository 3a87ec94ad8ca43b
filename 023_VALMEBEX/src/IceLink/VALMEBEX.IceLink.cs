using VALMEBEX.IceLink;
namespace VALMEBEX.IceLink {
///<summary>
/// Represents a state machine.
///</summary>
///<param name="T">T can be an enumerated value or class.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public abstract class StateMachine<T> {
	///<summary>
	/// Hides base abstract StateToValue.
	///</summary>
	///<param name="state">The state.</param>
	///<returns>
	/// The value that represents that state.
	///</returns>
	protected abstract int StateToValue(
		T state
	);
	///<summary>
	/// Hides base abstract ValueToState.
	///</summary>
	///<param name="value">The value.</param>
	///<returns>
	/// The state that represents that value.
	///</returns>
	protected abstract T ValueToState(
		int value
	);
	///<summary>
	/// Gets the current state.
	///</summary>
	public T State {
		get {
			return ValueToState(_StateValue);
		}
	}
	private int _StateValue;
	///<summary>
	/// Gets the current state value.
	///</summary>
	protected int StateValue {
		get {
			return _StateValue;
		}
		// Each assignment records when the new state began. The time spent in the state being left
		// goes to LastStateTicks, except on the first assignment, where SystemTimestamp still
		// holds the -1 sentinel.
		private set {
			// get timestamp
			var timestamp = ManagedStopwatch.GetTimestamp();
			// calculate last state ticks, not applicable in constructor
			if (SystemTimestamp != -1)
				LastStateTicks = timestamp - SystemTimestamp;
			// store system timestamp
			SystemTimestamp = timestamp;
			// store state value
			_StateValue = value;
		}
	}
	///<summary>
	/// Gets the system timestamp of when the last state occurred.
	///</summary>
	public long SystemTimestamp { get; private set; }
	///<summary>
	/// Gets the ticks elapsed in the last state.
	///</summary>
	public long LastStateTicks { get; private set; }
	///<summary>
	/// Gets the number of milliseconds elapsed in the last state.
	///</summary>
	public long LastStateMillis {
		get {
			var lastState = LastStateTicks;
			// A value of -1 means no transition has happened yet, so it is passed through rather
			// than divided into a bogus millisecond count.
			if (lastState == -1)
				return -1;
			else
				return lastState / Constants.TicksPerMillisecond;
		}
	}
	private System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<string>> _Transitions = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<string>>();
	private object _TransitionsLock = new object();
	///<summary>
	/// Create a StateMachine.
	///</summary>
	///<param name="initialState">The initial state.</param>
	public StateMachine(
		T initialState
	) {
		// Both sentinels must be set before StateValue is assigned. The setter relies on
		// SystemTimestamp being -1 to skip computing LastStateTicks for the initial state, so
		// LastStateTicks stays -1 until the first real transition.
		SystemTimestamp = -1;
		LastStateTicks = -1;
		StateValue = StateToValue(initialState);
	}
	///<summary>
	/// Adds a transition. All states must be explicitly transitioned from
	/// and set as a destination state to support a transition. Transition events are not
	/// guaranteed to fire in order.
	///</summary>
	///<param name="fromState">The state to transition from.</param>
	///<param name="toState">The state to transition to.</param>
	public void AddTransition(
		T fromState,
		T toState
	) {
		// Transitions are keyed by the integer state value turned into a string, not by T itself.
		// Two states that StateToValue maps to the same integer therefore share one transition
		// list.
		var fromStateValue = StateToValue(fromState).ToString();
		var toStateValue = StateToValue(toState).ToString();
		lock (_TransitionsLock) {
			// set up from state's transition dictionary
			System.Collections.Generic.List<string> toStateDestinations = null;
			// The first transition added from a state creates that state's destination list.
			// States that were never used as a source have no entry at all.
			if (!_Transitions.TryGetValue(fromStateValue, out toStateDestinations)) {
				_Transitions[fromStateValue] = toStateDestinations = new System.Collections.Generic.List<string>();
			}
			// add to state
			if (!toStateDestinations.Contains(toStateValue)) {
				// Adding the same transition twice keeps only one entry, so the destination list
				// never holds duplicates.
				toStateDestinations.Add(toStateValue);
			}
		}
	}
	///<summary>
	/// Checks whether or not the state machine can transition to the state.
	///</summary>
	///<param name="toState">The state to transition to.</param>
	public bool CanTransition(
		T toState
	) {
		var toStateValue = StateToValue(toState).ToString();
		lock (_TransitionsLock) {
			// look up from state
			System.Collections.Generic.List<string> toStateDestinations = null;
			// The lookup uses the current state. If no transition was ever added from it, nothing
			// is allowed, and this also covers a state that only appears as a destination.
			if (!_Transitions.TryGetValue(StateValue.ToString(), out toStateDestinations)) {
				return false;
			}
			// ensure transition can occur
			return toStateDestinations.Contains(toStateValue);
		}
	}
	///<summary>
	/// Transition the state. The CanTransition method can be used to determine before
	/// a transition occurs whether or not the state machine can transition to the state.
	///</summary>
	///<param name="toState">The state to transition to.</param>
	public bool Transition(
		T toState
	) {
		// The lock is held across both the check and the assignment, so no other Transition can
		// change the state between them. CanTransition takes the same lock again, which works
		// because Monitor locks are reentrant for the owning thread.
		lock (_TransitionsLock) {
			// check transition
			if (!CanTransition(toState)) {
				return false;
			}
			// transition
			StateValue = StateToValue(toState);
			return true;
		}
	}
}
///<summary>
/// Represents a node in a managed linked list.
///</summary>
///<param name="T">Node type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class LinkedListNode<T> where T : class {
	///<summary>
	/// The item stored within the node.
	///</summary>
	public T Value { get; private set; }
	///<summary>
	/// Returns the previous node.
	///</summary>
	public LinkedListNode<T> Previous { get; internal set; }
	///<summary>
	/// Returns the next node.
	///</summary>
	public LinkedListNode<T> Next { get; internal set; }
	///<summary>
	/// Create a ManagedLinkedListNode.
	///</summary>
	///<param name="item">The item to store.</param>
	public LinkedListNode(
		T item
	) {
		Value = item;
	}
}
///<summary>
/// Represents a managed linked list enumerator.
///</summary>
///<param name="T">List item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class LinkedListEnumerator<T> where T : class {
	private LinkedListNode<T> _Root;
	///<summary>
	/// Create a ManagedLinkedListEnumerator.
	///</summary>
	///<param name="root">The root node to enumerate.</param>
	public LinkedListEnumerator(
		LinkedListNode<T> root
	) {
		_Root = root;
	}
	///<summary>
	/// Gets the current item.
	///</summary>
	public T Current {
		get {
			return _CurrentNode.Value;
		}
	}
	///<summary>
	/// Gets the current node.
	///</summary>
	public LinkedListNode<T> CurrentNode {
		get {
			return _CurrentNode;
		}
	}
	private LinkedListNode<T> _CurrentNode;
	private bool _Started = false;
	///<summary>
	/// Move the enumerator to the next item.
	///</summary>
	///<returns>
	/// True if the enumerator MoveNext; false otherwise.
	///</returns>
	public bool MoveNext() {
		// _Started tells the state before the first MoveNext apart from the state after the end
		// was passed. In both states _CurrentNode is null.
		if (_CurrentNode == null && (!_Started)) {
			_Started = true;
			_CurrentNode = _Root;
		}
		else {
			_CurrentNode = _CurrentNode.Next;
		}
		return _CurrentNode != null;
	}
	///<summary>
	/// Reset the enumerator.
	///</summary>
	public void Reset() {
		_Started = false;
		_CurrentNode = null;
	}
}
internal class InternalConcurrentDictionary<TKey, TValue>
	where TValue : class {
	private System.Collections.Generic.Dictionary<TKey, TValue> _dictionary;
	private object _locker;
	public int Count {
		get {
			lock (_locker) {
				return _dictionary.Count;
			}
		}
	}
	public bool IsEmpty {
		get {
			lock (_locker) {
				return Count == 0;
			}
		}
	}
	public System.Collections.Generic.ICollection<TKey> Keys {
		get {
			lock (_locker) {
				return _dictionary.Keys;
			}
		}
	}
	public System.Collections.Generic.ICollection<TValue> Values {
		get {
			lock (_locker) {
				return _dictionary.Values;
			}
		}
	}
	public InternalConcurrentDictionary(
		Function1<TKey, string> hashCallback
	) {
		_dictionary = new System.Collections.Generic.Dictionary<TKey, TValue>();
		_locker = new object();
	}
	public void Clear() {
		lock (_locker) {
			_dictionary.Clear();
		}
	}
	public bool ContainsKey(
		TKey key
	) {
		lock (_locker) {
			return _dictionary.ContainsKey(key);
		}
	}
	public TValue GetOrAdd(
		TKey key,
		Function1<TKey, TValue> valueFactory
	) {
		lock (_locker) {
			// ContainsKey takes the same lock again, which works because Monitor is reentrant.
			// valueFactory runs while the lock is held, so it is called at most once per missing
			// key. It must not block on another thread that uses this dictionary.
			if (ContainsKey(key))
				return _dictionary[key];
			var newValue = valueFactory(key);
			_dictionary.Add(key, newValue);
			return newValue;
		}
	}
	public TValue AddOrUpdate(
		TKey key,
		TValue addValue,
		Function2<TKey, TValue, TValue> updateValueFactory
	) {
		lock (_locker) {
			if (ContainsKey(key)) {
				var existingValue = _dictionary[key];
				// The update factory also runs under the lock, so the read, the update and the
				// write happen as one step for other callers of this dictionary.
				var newValue = updateValueFactory(key, existingValue);
				_dictionary[key] = newValue;
				return newValue;
			}
			else {
				_dictionary.Add(key, addValue);
				return addValue;
			}
		}
	}
	public bool TryAdd(
		TKey key,
		TValue value
	) {
		lock (_locker) {
			if (ContainsKey(key))
				return false;
			_dictionary.Add(key, value);
			return true;
		}
	}
	public bool TryGetValue(
		TKey key,
		out TValue value
	) {
		lock (_locker) {
			if (ContainsKey(key)) {
				var tValue = _dictionary[key];
				// A key stored with a null value is reported as absent, and value comes back null.
				if (tValue != null) {
					value = tValue;
					return true;
				}
			}
			value = null;
			return false;
		}
	}
	public bool TryRemove(
		TKey key,
		out TValue value
	) {
		lock (_locker) {
			if (ContainsKey(key)) {
				// The value is read before the removal so that it can be handed back to the
				// caller.
				value = _dictionary[key];
				_dictionary.Remove(key);
				return true;
			}
			else {
				value = null;
				return false;
			}
		}
	}
	public bool TryUpdate(
		TKey key,
		TValue newValue,
		TValue comparisonValue
	) {
		lock (_locker) {
			// Because TValue is constrained to class, == here compares references. An equal but
			// distinct comparison object does not match.
			if (ContainsKey(key) && _dictionary[key] == comparisonValue) {
				_dictionary[key] = newValue;
				return true;
			}
			else {
				return false;
			}
		}
	}
}
internal class InternalConcurrentQueue<T> {
	private System.Collections.Generic.List<T> backingData;
	public int Count { get { return backingData.Count; } }
	public bool IsEmpty { get { return Count == 0; } }
	public InternalConcurrentQueue() {
		backingData = new System.Collections.Generic.List<T>();
	}
	public void Enqueue(
		T item
	) {
		// The list instance itself serves as the lock object.
		var backingDataLock = backingData;
		lock (backingDataLock) {
			backingData.Add(item);
		}
	}
	public bool TryDequeue(
		out T item
	) {
		var backingDataLock = backingData;
		lock (backingDataLock) {
			if (IsEmpty) {
				item = default(T);
				return false;
			}
			else {
				// The head is taken from index 0, and RemoveAt(0) shifts the remaining items down,
				// so each dequeue costs time proportional to Count.
				item = backingData[0];
				backingData.RemoveAt(0);
				return true;
			}
		}
	}
	public bool TryPeek(
		out T item
	) {
		var backingDataLock = backingData;
		lock (backingDataLock) {
			if (IsEmpty) {
				item = default(T);
				return false;
			}
			else {
				item = backingData[0];
				return true;
			}
		}
	}
}
internal class InternalConcurrentStack<T> {
	private System.Collections.Generic.List<T> backingData;
	public int Count { get { return backingData.Count; } }
	public bool IsEmpty { get { return Count == 0; } }
	public InternalConcurrentStack() {
		backingData = new System.Collections.Generic.List<T>();
	}
	public void Clear() {
		var backingDataLock = backingData;
		lock (backingDataLock) {
			backingData.Clear();
		}
	}
	public void Push(
		T item
	) {
		var backingDataLock = backingData;
		lock (backingDataLock) {
			backingData.Add(item);
		}
	}
	public bool TryPeek(
		out T result
	) {
		var backingDataLock = backingData;
		lock (backingDataLock) {
			if (IsEmpty) {
				result = default(T);
				return false;
			}
			else {
				// The end of the list is the top of the stack, so push and pop both work at the
				// tail without shifting.
				result = backingData[backingData.Count - 1];
				return true;
			}
		}
	}
	public bool TryPop(
		out T result
	) {
		var backingDataLock = backingData;
		lock (backingDataLock) {
			if (IsEmpty) {
				result = default(T);
				return false;
			}
			else {
				result = backingData[backingData.Count - 1];
				backingData.RemoveAt(backingData.Count - 1);
				return true;
			}
		}
	}
}
///<summary>
/// Represents a managed thread safe dictionary.
///</summary>
///<param name="TKey">Dictionary key type.</param>
///<param name="TValue">Dictionary value type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class ManagedConcurrentDictionary<TKey, TValue>
	where TValue : class {
	private InternalConcurrentDictionary<TKey, TValue> _dictionary;
	///<summary>
	/// Gets the number of entries in the dictionary.
	///</summary>
	public int Count { get { return _dictionary.Count; } }
	///<summary>
	/// Gets a value indicating whether the dictionary is empty.
	///</summary>
	public bool IsEmpty { get { return _dictionary.IsEmpty; } }
	///<summary>
	/// Gets the dictionary keys.
	///</summary>
	public System.Collections.Generic.ICollection<TKey> Keys { get { return _dictionary.Keys; } }
	///<summary>
	/// Gets the dictionary values.
	///</summary>
	public System.Collections.Generic.ICollection<TValue> Values { get { return _dictionary.Values; } }
	///<summary>
	/// Create a ManagedConcurrentDictionary.
	///</summary>
	///<param name="hashCallback">The custom hashing delegate.</param>
	public ManagedConcurrentDictionary(
		Function1<TKey, string> hashCallback
	) {
		if (hashCallback == null) {
			// When no callback is given, keys are hashed with ToString. That means a null key
			// would throw when the hash is used.
			_dictionary = new InternalConcurrentDictionary<TKey, TValue>(Hash);
		}
		else {
			_dictionary = new InternalConcurrentDictionary<TKey, TValue>(hashCallback);
		}
	}
	///<summary>
	/// Calls the class constructor with a default hash delegate.
	///</summary>
	public ManagedConcurrentDictionary() : this(null) { }
	///<param name="key">The key.</param>
	///<returns>
	/// The calculated hash.
	///</returns>
	private string Hash(
		TKey key
	) {
		return key.ToString();
	}
	///<summary>
	/// Removes all entries in the dictionary.
	///</summary>
	public void Clear() {
		_dictionary.Clear();
	}
	///<summary>
	/// Check if the dictionary contains the provided key.
	///</summary>
	///<param name="key">The key.</param>
	/// <code>
	/// if (dict.ContainsKey(key)) {
	///     // do something
	/// }
	/// </code>
	public bool ContainsKey(
		TKey key
	) {
		return _dictionary.ContainsKey(key);
	}
	///<summary>
	/// Get value at key index, adding key with value factory if there is no value.
	///</summary>
	///<param name="key">The key.</param>
	///<param name="valueFactory">The value creation callback.</param>
	/// <code>
	/// var value = dict.GetOrAdd(key, CreateValue);
	/// // do something
	/// </code>
	public TValue GetOrAdd(
		TKey key,
		Function1<TKey, TValue> valueFactory
	) {
		// The lambda wraps the caller's delegate in the internal delegate type. valueFactory is
		// only invoked when the key is missing.
		return _dictionary.GetOrAdd(key, k => valueFactory(k));
	}
	///<summary>
	/// Try adding a value to the dictionary.
	///</summary>
	///<param name="key">The add key.</param>
	///<param name="value">The add value.</param>
	/// <code>
	/// if (dict.TryAdd(key, value)) {
	///     // do something
	/// }
	/// </code>
	public bool TryAdd(
		TKey key,
		TValue value
	) {
		return _dictionary.TryAdd(key, value);
	}
	///<summary>
	/// Adds the provided key and value; if the key already exists, calls update factory and stores the return value.
	///</summary>
	///<param name="key">The add key.</param>
	///<param name="addValue">The add value.</param>
	///<param name="updateValueFactory">The update value callback.</param>
	/// <code>
	/// var value = dict.AddOrUpdate(key, value, UpdateValue);
	/// // do something
	/// </code>
	public TValue AddOrUpdate(
		TKey key,
		TValue addValue,
		Function2<TKey, TValue, TValue> updateValueFactory
	) {
		// The update callback receives the key and the existing value, and its result replaces the
		// stored value.
		return _dictionary.AddOrUpdate(key, addValue, (k, v) => updateValueFactory(k, v));
	}
	///<summary>
	/// Adds or replaces a value in the dictionary.
	///</summary>
	///<param name="key">The add key.</param>
	///<param name="addValue">The add value.</param>
	/// <code>
	/// var value = dict.AddOrUpdate(key, value);
	/// // do something
	/// </code>
	public TValue AddOrUpdate(
		TKey key,
		TValue addValue
	) {
		// When the key exists, the stored value is simply replaced by addValue. Either way,
		// addValue is returned.
		return _dictionary.AddOrUpdate(key, addValue, (k, v) => addValue);
	}
	///<summary>
	/// Gets a value in the dictionary.
	///</summary>
	///<param name="key">The get key.</param>
	///<param name="value">The get value.</param>
	/// <code>
	/// TValue value;
	/// if (dict.TryGetValue(key, out value)) {
	///    // do something
	///}
	///</code>
	public bool TryGetValue(
		TKey key,
		out TValue value
	) {
		return _dictionary.TryGetValue(key, out value);
	}
	///<summary>
	/// Removes a value from the dictionary.
	///</summary>
	///<param name="key">The remove key.</param>
	///<param name="value">The remove value.</param>
	/// <code>
	/// TValue value;
	/// if (dict.TryRemove(key, out value)) {
	///     // do something
	/// }
	/// </code>
	public bool TryRemove(
		TKey key,
		out TValue value
	) {
		return _dictionary.TryRemove(key, out value);
	}
	///<summary>
	/// Removes a value from the dictionary.
	///</summary>
	///<param name="key">The remove key.</param>
	/// <code>
	/// if (dict.TryRemove(key)) {
	///     // do something
	/// }
	/// </code>
	public bool TryRemove(
		TKey key
	) {
		// The removed value is thrown away; only whether a removal happened is reported.
		TValue value = null;
		return _dictionary.TryRemove(key, out value);
	}
	///<summary>
	/// Updates a value in the dictionary.
	///</summary>
	///<param name="key">The update key.</param>
	///<param name="newValue">The update value.</param>
	///<param name="comparisonValue">The comparison value.</param>
	/// <code>
	/// if (dict.TryUpdate(key, newDeviceInfo, oldDeviceInfo)) {
	///     // do something
	/// }
	/// </code>
	public bool TryUpdate(
		TKey key,
		TValue newValue,
		TValue comparisonValue
	) {
		return _dictionary.TryUpdate(key, newValue, comparisonValue);
	}
}
///<summary>
/// Represents a managed thread safe queue.
///</summary>
///<param name="T">Queue item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class ManagedConcurrentQueue<T> {
	private InternalConcurrentQueue<T> _queue;
	///<summary>
	/// Gets the number of items in the queue.
	///</summary>
	public int Count { get { return _queue.Count; } }
	///<summary>
	/// Gets whether or not the queue is empty.
	///</summary>
	public bool IsEmpty { get { return _queue.IsEmpty; } }
	///<summary>
	/// Create a ManagedConcurrentQueue.
	///</summary>
	public ManagedConcurrentQueue() {
		_queue = new InternalConcurrentQueue<T>();
	}
	///<summary>
	/// Enqueues an item in the queue.
	///</summary>
	///<param name="item">The item to enqueue.</param>
	public void Enqueue(
		T item
	) {
		_queue.Enqueue(item);
	}
	///<summary>
	/// Try dequeuing an item from the queue.
	///</summary>
	///<param name="item">The item to dequeue.</param>
	/// <code>
	/// while (!_queue.IsEmpty) {
	///     T item;
	///     if (_queue.TryDequeue(out item)) {
	///         // do something
	///     }
	/// }
	/// </code>
	public bool TryDequeue(
		out T item
	) {
		return _queue.TryDequeue(out item);
	}
	///<summary>
	/// Try peeking an item's value in the queue without removing it.
	///</summary>
	///<param name="item">The item to peek.</param>
	public bool TryPeek(
		out T item
	) {
		return _queue.TryPeek(out item);
	}
}
///<summary>
/// Represents a managed thread safe stack.
///</summary>
///<param name="TValue">Stack item value type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class ManagedConcurrentStack<TValue> {
	private InternalConcurrentStack<TValue> _stack;
	///<summary>
	/// Gets the number of entries in the stack.
	///</summary>
	public int Count { get { return _stack.Count; } }
	///<summary>
	/// Gets a value indicating whether the stack is empty.
	///</summary>
	public bool IsEmpty { get { return _stack.IsEmpty; } }
	///<summary>
	/// Create a ManagedConcurrentStack.
	///</summary>
	public ManagedConcurrentStack() {
		_stack = new InternalConcurrentStack<TValue>();
	}
	///<summary>
	/// Push an item onto the stack.
	///</summary>
	///<param name="item">The item to put on the stack.</param>
	public void Push(
		TValue item
	) {
		_stack.Push(item);
	}
	///<summary>
	/// Clear the stack.
	///</summary>
	public void Clear() {
		_stack.Clear();
	}
	///<summary>
	/// Try peeking an item from the stack.
	///</summary>
	///<param name="result">The item to peek.</param>
	/// <code>
	/// while (!_stack.IsEmpty) {
	///     TValue item;
	///     if (_stack.TryPeek(out item)) {
	///         // do something
	///     }
	/// }
	/// </code>
	public bool TryPeek(
		out TValue result
	) {
		return _stack.TryPeek(out result);
	}
	///<summary>
	/// Try popping an item from the stack.
	///</summary>
	///<param name="result">The item to pop.</param>
	/// <code>
	/// while (!_stack.IsEmpty) {
	///     TValue item;
	///     if (_stack.TryPop(out item)) {
	///         // do something
	///     }
	/// }
	/// </code>
	public bool TryPop(
		out TValue result
	) {
		return _stack.TryPop(out result);
	}
}
///<summary>
/// Represents a self-managed collection capable of insertion, removal, and retrieval
/// in constant time. Enumeration does not occur in a thread-safe manner.
/// To create a ManagedLinkedList with N items:
/// managedList Item0 next Item1 next ... Item(N-1) ;
/// managedList.Count == N;
///</summary>
///<param name="T">List item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class LinkedList<T> where T : class {
	///<summary>
	/// Gets the first linked list node.
	///</summary>
	public LinkedListNode<T> First { get; private set; }
	///<summary>
	/// Gets the last linked list node.
	///</summary>
	public LinkedListNode<T> Last { get; private set; }
	private int _Count;
	///<summary>
	/// Gets the number of items in the linked list.
	///</summary>
	public int Count { get { return _Count; } }
	///<summary>
	/// Adds the provided item to the front of the list.
	///</summary>
	///<param name="value">The item to add.</param>
	///<returns>
	/// An ManagedLinkedListNode containing the provided value.
	///</returns>
	public LinkedListNode<T> AddFirst(
		T value
	) {
		// For an empty list, the new node becomes both First and Last and the count is set
		// directly. Otherwise the insert goes through AddBeforeNode, which keeps First and the
		// count up to date.
		if (First == null) {
			First = new LinkedListNode<T>(value);
			Last = First;
			_Count = 1;
			return First;
		}
		else {
			return AddBeforeNode(First, value);
		}
	}
	///<summary>
	/// Adds the provided item to the end of the list.
	///</summary>
	///<param name="value">The item to add.</param>
	///<returns>
	/// An ManagedLinkedListNode containing the provided value.
	///</returns>
	public LinkedListNode<T> AddLast(
		T value
	) {
		// Mirrors AddFirst: an empty list gets a single node that is both ends, and otherwise the
		// node is appended after Last.
		if (Last == null) {
			Last = new LinkedListNode<T>(value);
			First = Last;
			_Count = 1;
			return Last;
		}
		else {
			return AddAfterNode(Last, value);
		}
	}
	///<summary>
	/// Removes and returns the first node from the list.
	///</summary>
	///<returns>
	/// True if the node is removed; false otherwise.
	///</returns>
	public bool RemoveFirst() {
		return RemoveNode(First);
	}
	///<summary>
	/// Removes and returns the last node from the list.
	///</summary>
	///<returns>
	/// True if the node is removed; false otherwise.
	///</returns>
	public bool RemoveLast() {
		return RemoveNode(Last);
	}
	///<summary>
	/// Adds the provided item in front of the provided node.
	///</summary>
	///<param name="node">The node whose following node we'll insert the value after.</param>
	///<param name="value">The value to insert.</param>
	///<returns>
	/// An ManagedLinkedListNode containing the provided value.
	///</returns>
	public LinkedListNode<T> AddBeforeNode(
		LinkedListNode<T> node,
		T value
	) {
		if (node == null) {
			throw new System.Exception("Node cannot be null.");
		}
		// The new node takes over the slot in front of node. Its old predecessor, if any, is
		// relinked to point forward to the new node.
		var produced = new LinkedListNode<T>(value) {
			Previous = node.Previous,
			Next = node
		};
		if (node.Previous != null)
			node.Previous.Next = produced;
		node.Previous = produced;
		// A new node with no predecessor was inserted in front of the head, so it becomes First.
		if (produced.Previous == null)
			First = produced;
		_Count++;
		return produced;
	}
	///<summary>
	/// Adds the provided item after the provided node.
	///</summary>
	///<param name="node">The node whose previous node we'll insert the value after.</param>
	///<param name="value">The value to insert.</param>
	///<returns>
	/// An ManagedLinkedListNode containing the provided value.
	///</returns>
	public LinkedListNode<T> AddAfterNode(
		LinkedListNode<T> node,
		T value
	) {
		if (node == null) {
			throw new System.Exception("Node cannot be null.");
		}
		// The new node takes over the slot after node. The old successor, if any, is relinked to
		// point back to the new node.
		var current = new LinkedListNode<T>(value) {
			Previous = node,
			Next = node.Next
		};
		if (node.Next != null)
			node.Next.Previous = current;
		node.Next = current;
		// A new node with no successor was inserted after the tail, so it becomes Last.
		if (current.Next == null)
			Last = current;
		_Count++;
		return current;
	}
	///<summary>
	/// Removes and returns the node containing the provided value.
	///</summary>
	///<remarks>
	/// This method performs a linear search for the item; if you already have the node,
	/// use the RemoveNode method to not incur a linear search penalty.
	///</remarks>
	///<param name="value">The item to remove.</param>
	///<returns>
	/// True if the item is removed; false otherwise.
	///</returns>
	public bool Remove(
		T value
	) {
		// linear search for node, O(n)
		var enumerator = GetEnumerator();
		while (enumerator.MoveNext()) {
			// The item is matched by reference (== on a class type), not by Equals. Only the first
			// matching node is removed.
			if (enumerator.Current == value) {
				return RemoveNode(enumerator.CurrentNode);
			}
		}
		return false;
	}
	///<summary>
	/// Removes the provided node from the list in constant time.
	///</summary>
	///<param name="node">The node to remove.</param>
	///<returns>
	/// True if the node is removed, false otherwise.
	///</returns>
	public bool RemoveNode(
		LinkedListNode<T> node
	) {
		if (node == null) {
			return false;
		}
		var next = node.Next;
		var previous = node.Previous;
		// we can't tell if it was never added when the first and last references are null
		if (next == null && previous == null && First != node && Last != node) {
			return false;
		}
		// update head and tail references if applicable
		if (First == node)
			First = next;
		// Last moves back to the previous node. For a single-node list, First and Last both end up
		// null.
		if (Last == node)
			Last = previous;
		// disconnect node
		if (next != null)
			next.Previous = previous;
		if (previous != null)
			previous.Next = next;
		// reset node
		node.Next = null;
		// Clearing both links lets the detached node be recognised by the unlinked check if
		// RemoveNode is called on it again.
		node.Previous = null;
		// The count is only decremented on the path where the node was actually unlinked.
		_Count--;
		return true;
	}
	///<summary>
	/// Gets the list represented as a System.Collections.Generic.List, O(n).
	///</summary>
	public System.Collections.Generic.List<T> ToList(
	) {
		var list = new System.Collections.Generic.List<T>();
		var enumerator = GetEnumerator();
		while (enumerator.MoveNext()) {
			list.Add(enumerator.Current);
		}
		return list;
	}
	///<summary>
	/// Clears the list.
	///</summary>
	public void Clear() {
		// Nodes are removed one at a time so that every node has its links cleared. Any node
		// reference a caller still holds is then fully detached.
		while (First != null) {
			RemoveFirst();
		}
		_Count = 0;
	}
	///<summary>
	/// Gets an enumerator.
	///</summary>
	public LinkedListEnumerator<T> GetEnumerator() {
		// The enumerator captures First at creation time. A node added at the front afterwards is
		// not visited.
		return new LinkedListEnumerator<T>(First);
	}
}
///<summary>
/// Represents a pair of items whose values can be changed.
///</summary>
///<param name="T1">The first item type.</param>
///<param name="T2">The second item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class MutablePair<T1, T2> {
	///<summary>
	/// Gets and sets the first item.
	///</summary>
	public T1 Item1 { get; set; }
	///<summary>
	/// Gets and sets the second item.
	///</summary>
	public T2 Item2 { get; set; }
	///<summary>
	/// Create a MutablePair.
	///</summary>
	///<param name="item1">The first item.</param>
	///<param name="item2">The second item.</param>
	public MutablePair(
		T1 item1,
		T2 item2
	) {
		Item1 = item1;
		Item2 = item2;
	}
}
///<summary>
/// Represents an item with a mutable value.
///</summary>
///<param name="T">The item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class MutableUnit<T> {
	///<summary>
	/// Gets and sets the value
	///</summary>
	public T Item { get; set; }
	///<summary>
	/// Create a Unit.
	///</summary>
	///<param name="item">The item whose value to wrap.</param>
	public MutableUnit(
		T item
	) {
		Item = item;
	}
}
///<summary>
/// Represents a pair of items.
///</summary>
///<param name="T1">The first item type.</param>
///<param name="T2">The second item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class Pair<T1, T2> {
	///<summary>
	/// Gets the first item in the tuple.
	///</summary>
	public T1 Item1 { get; private set; }
	///<summary>
	/// Gets the second tiem in the tuple.
	///</summary>
	public T2 Item2 { get; private set; }
	///<summary>
	/// Create a Pair.
	///</summary>
	///<param name="item1">The first item.</param>
	///<param name="item2">The second item.</param>
	public Pair(
		T1 item1,
		T2 item2
	) {
		Item1 = item1;
		Item2 = item2;
	}
	///<summary>
	/// Gets the hash code of the object.
	///</summary>
	public override int GetHashCode() {
		// The hash is the sum of the two item hashes, with null counting as 0. Swapped pairs
		// therefore hash alike: items hashing to 3 and 7 give 10 in either order, and Equals then
		// tells them apart.
		return (Item1 == null ? 0 : Item1.GetHashCode()) + (Item2 == null ? 0 : Item2.GetHashCode());
	}
	///<summary>
	/// Gets whether or not the objects are equal.
	///</summary>
	public override bool Equals(
		object obj
	) {
		var pair = obj as Pair<T1, T2>;
		if (pair != null) {
			// Equality is decided by the other pair's items calling Equals. Two nulls in the same
			// position count as equal, and a null against a non-null does not.
			if (pair.Item1 != null) {
				if (!pair.Item1.Equals(Item1)) {
					return false;
				}
			}
			else if (Item1 != null) {
				return false;
			}
			if (pair.Item2 != null) {
				return pair.Item2.Equals(Item2);
			}
			return Item2 == null;
		}
		return false;
	}
}
///<summary>
/// Represents a priority queue backed by a binary heap, ordered by a comparer.
///</summary>
///<param name="T">Queue item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class PriorityQueue<T> {
	///<summary>
	/// Create a PriorityQueue.
	///</summary>
	///<param name="comparer">The item comparer.</param>
	public PriorityQueue(
		Function2<T, T, CompareResult> comparer
	) {
		Comparer = comparer;
	}
	///<summary>
	/// Adds the provided item to the queue.
	///</summary>
	///<param name="item">The item to enqueue.</param>
	public void Enqueue(
		T item
	) {
		// This is a min-heap: an item the comparer ranks Negative against another sits above it
		// and is dequeued first. The new item starts at the last index and moves up.
		Data.Add(item);
		// heapify up
		var i = Data.Count - 1;
		while (i > 0) {
			// Parent of index i in the array-backed heap. For example, i = 5 gives p = 2, and i =
			// 6 also gives p = 2.
			var p = (i - 1) / 2;
			if (Comparer(Data[i], Data[p]) == CompareResult.Negative) {
				var temp = Data[i];
				Data[i] = Data[p];
				Data[p] = temp;
			}
			else {
				break;
			}
			i = p;
		}
	}
	///<summary>
	/// Gets whether or not the provided item exists in the queue.
	///</summary>
	///<param name="item">The item to check for.</param>
	///<returns>
	/// True if the item exists; false otherwise.
	///</returns>
	public bool Exists(
		T item
	) {
		// Existence is decided by the comparer returning Equal, not by reference or Equals. This
		// is a linear scan over the heap array.
		foreach (var testItem in Data) {
			if (Comparer(testItem, item) == CompareResult.Equal) {
				return true;
			}
		}
		return false;
	}
	///<summary>
	/// Removes the item at the top of the queue.
	///</summary>
	///<returns>
	/// The value that was at the top of the queue.
	///</returns>
	public T Dequeue() {
		// The queue must not be empty. Data[0] is read without a check, so an empty queue throws
		// here. The last element is moved into the root slot and then sifted down.
		var i = Data.Count - 1;
		var max = Data[0];
		Data[0] = Data[i];
		Data.RemoveAt(i);
		// After the removal, i is the highest valid index, and it bounds the child indices below.
		i--;
		int parentI = 0;
		while (true) {
			// Children of parent index p are 2p+1 and 2p+2. For example, parent 1 has children 3
			// and 4.
			var childI = parentI * 2 + 1;
			if (childI > i)
				break;
			int rightChildI = childI + 1;
			// The smaller of the two children is chosen, so that after the swap the parent ranks
			// no higher than either child.
			if (rightChildI <= i && Comparer(Data[rightChildI], Data[childI]) == CompareResult.Negative) {
				childI = rightChildI;
			}
			// Sifting stops as soon as the parent is not Positive against its smaller child. Equal
			// items are left in place.
			if (Comparer(Data[parentI], Data[childI]) == CompareResult.Positive) {
				var temp = Data[parentI];
				Data[parentI] = Data[childI];
				Data[childI] = temp;
			}
			else {
				break;
			}
			parentI = childI;
		}
		return max;
	}
	///<summary>
	/// Peeks the item at the top of the queue without removing it.
	///</summary>
	///<returns>
	/// The value at the top of the queue.
	///</returns>
	public T Peek() {
		// An empty queue returns default(T) instead of throwing. For reference types this is null,
		// which cannot be told apart from a stored null.
		if (Data.Count == 0) {
			return default(T);
		}
		else {
			return Data[0];
		}
	}
	///<summary>
	/// Gets the current number of items in the queue.
	///</summary>
	public int Count {
		get {
			return Data.Count;
		}
	}
	///<summary>
	/// Checks whether or not the queue is consistent. An inconsistent queue
	/// will throw an exception in Dequeue.
	///</summary>
	///<returns>
	/// True if the queue is consistent; false otherwise.
	///</returns>
	public bool IsConsistent() {
		// is this a heap?
		if (Data.Count == 0)
			return true;
		var lastParent = Data.Count - 1;
		// Every element is compared against its two children at indices 2i+1 and 2i+2. A parent
		// ranked Positive against a child breaks the heap order.
		for (var i = 0; i < Data.Count; i++) {
			var leftChild = 2 * i + 1;
			var rightChild = 2 * i + 2;
			if (leftChild <= lastParent && Comparer(Data[i], Data[leftChild]) == CompareResult.Positive) {
				return false;
			}
			if (rightChild <= lastParent && Comparer(Data[i], Data[rightChild]) == CompareResult.Positive) {
				return false;
			}
		}
		return true;
	}
	private Function2<T, T, CompareResult> Comparer;
	private System.Collections.Generic.List<T> Data = new System.Collections.Generic.List<T>();
}
///<summary>
/// Represents a log provider that stores all events in memory in
/// the exact order they occurred. Primarily used for testing.
///</summary>
[System.Runtime.InteropServices.ComVisible(true)]
public class LogEventLogProvider : LogProvider {
	private System.Collections.Generic.List<LogEvent> _Events = new System.Collections.Generic.List<LogEvent>();
	private object _EventsLock = new object();
	///<summary>
	/// Gets the events in the log.
	///</summary>
	public LogEvent[] Events {
		get {
			lock (_EventsLock) {
				// A copy is returned, so callers can iterate it while other threads keep logging.
				return _Events.ToArray();
			}
		}
	}
	///<summary>
	/// Create a LogEventLogProvider.
	///</summary>
	public LogEventLogProvider() : this(LogLevel.Info) { }
	///<summary>
	/// Create a LogEventLogProvider.
	///</summary>
	///<param name="level">The level to log.</param>
	public LogEventLogProvider(
		LogLevel level
	) {
		Level = level;
	}
	///<summary>
	/// Clear the log.
	///</summary>
	///<returns>
	/// The events that were cleared.
	///</returns>
	public LogEvent[] Clear() {
		LogEvent[] clearedEvents;
		lock (_EventsLock) {
			clearedEvents = _Events.ToArray();
			// The list is swapped for a new one under the lock. Every event logged before the swap
			// is in the returned array, and every event after it lands in the new list.
			_Events = new System.Collections.Generic.List<LogEvent>();
		}
		return clearedEvents;
	}
	///<summary>
	/// Log an event.
	///</summary>
	///<param name="logEvent">The event to log.</param>
	protected override void DoLog(
		LogEvent logEvent
	) {
		lock (_EventsLock) {
			// The lock keeps concurrent DoLog calls from corrupting the list, and events are kept
			// in the order they acquired the lock.
			_Events.Add(logEvent);
		}
	}
}
///<summary>
/// Represents a TLS certificate, used in datagram (UDP) connections.
///</summary>
[System.Runtime.InteropServices.ComVisible(true)]
public class TlsCertificate : Certificate<TlsCertificate, TlsFingerprint> {
	///<summary>
	/// Gets and sets whether or not to use RSA or ECDSA. For backwards
	/// compatibility reasons, this value defaults to RSA.
	///</summary>
	public static AsymmetricKeyType DefaultKeyType { get; set; } = AsymmetricKeyType.Rsa;
	///<summary>
	/// Hides base abstract CreateFingerprint.
	///</summary>
	///<param name="algorithm">The fingerprint algorithm.</param>
	///<param name="value">The fingerprint value.</param>
	///<returns>
	/// A fingerprint object.
	///</returns>
	protected override TlsFingerprint CreateFingerprint(
		string algorithm,
		string value
	) {
		if (Log.IsDebugEnabled) {
			// The check skips the string formatting entirely when debug logging is off.
			Log.Debug(string.Format("Calculated TLS certificate fingerprint {0} for algorithm {1}.", value.ToString(), algorithm));
		}
		return new TlsFingerprint(algorithm, value.ToString());
	}
	///<summary>
	/// Hides base abstract CreateCertificate.
	///</summary>
	///<returns>
	/// A certificate object.
	///</returns>
	protected override TlsCertificate CreateCertificate() {
		return new TlsCertificate();
	}
	///<summary>
	/// Overrides base ParseBytes.
	///</summary>
	///<param name="bytes">The bytes to parse.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate ParseBytes(
		byte[] bytes
	) {
		return ParseBytes<TlsCertificate, TlsFingerprint>(bytes, new TlsCertificate());
	}
	///<summary>
	/// Overrides base GenerateCertificateFromOldCertificate.
	///</summary>
	///<param name="oldCertificate">The old certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificateFromOldCertificate(
		TlsCertificate oldCertificate
	) {
		return GenerateCertificateFromOldCertificate<TlsCertificate, TlsFingerprint>(oldCertificate, new TlsCertificate());
	}
	///<summary>
	/// Overrides base GenerateCertificateFromOldCertificate.
	///</summary>
	///<param name="oldCertificate">The old certificate.</param>
	///<param name="expirationDate">The expiration date to use for the new certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificateFromOldCertificate(
		TlsCertificate oldCertificate,
		System.DateTime expirationDate
	) {
		return GenerateCertificateFromOldCertificate<TlsCertificate, TlsFingerprint>(oldCertificate, expirationDate, new TlsCertificate());
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate() {
		// DefaultKeyType is read at call time, so changing it affects certificates generated
		// afterwards.
		return GenerateCertificate(DefaultKeyType);
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="keyType">The type of key for this certificate to use.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		AsymmetricKeyType keyType
	) {
		// A fresh key of the requested type is created for every certificate generated this way.
		return GenerateCertificate(AsymmetricKey.CreateKey(keyType));
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="key">The key to use for this certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		AsymmetricKey key
	) {
		return GenerateCertificate<TlsCertificate, TlsFingerprint>(key, new TlsCertificate());
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="name">The name this certificate will use for both the issuer and the subject.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string name
	) {
		return GenerateCertificate(name, DefaultKeyType);
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="name">The name this certificate will use for both the issuer and the subject.</param>
	///<param name="keyType">The type of key for this certificate to use.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string name,
		AsymmetricKeyType keyType
	) {
		return GenerateCertificate(name, AsymmetricKey.CreateKey(keyType));
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="name">The name this certificate will use for both the issuer and the subject.</param>
	///<param name="key">The key to use for this certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string name,
		AsymmetricKey key
	) {
		return GenerateCertificate<TlsCertificate, TlsFingerprint>(name, key, new TlsCertificate());
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="issuerName">The value this certificate will use for the issuer name.</param>
	///<param name="subjectName">The value this certificate will use for the subject name.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string issuerName,
		string subjectName
	) {
		return GenerateCertificate(issuerName, subjectName, DefaultKeyType);
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="issuerName">The value this certificate will use for the issuer name.</param>
	///<param name="subjectName">The value this certificate will use for the subject name.</param>
	///<param name="keyType">The type of key for this certificate to use.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string issuerName,
		string subjectName,
		AsymmetricKeyType keyType
	) {
		return GenerateCertificate(issuerName, subjectName, AsymmetricKey.CreateKey(keyType));
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="issuerName">The value this certificate will use for the issuer name.</param>
	///<param name="subjectName">The value this certificate will use for the subject name.</param>
	///<param name="key">The key to use for this certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string issuerName,
		string subjectName,
		AsymmetricKey key
	) {
		return GenerateCertificate<TlsCertificate, TlsFingerprint>(issuerName, subjectName, key, new TlsCertificate());
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="issuerName">The value this certificate will use for the issuer name.</param>
	///<param name="subjectName">The value this certificate will use for the subject name.</param>
	///<param name="expirationDate">The expiration date to use for this certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string issuerName,
		string subjectName,
		System.DateTime expirationDate
	) {
		return GenerateCertificate(issuerName, subjectName, expirationDate, DefaultKeyType);
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="issuerName">The value this certificate will use for the issuer name.</param>
	///<param name="subjectName">The value this certificate will use for the subject name.</param>
	///<param name="expirationDate">The expiration date to use for this certificate.</param>
	///<param name="keyType">The type of key for this certificate to use.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string issuerName,
		string subjectName,
		System.DateTime expirationDate,
		AsymmetricKeyType keyType
	) {
		return GenerateCertificate(issuerName, subjectName, expirationDate, AsymmetricKey.CreateKey(keyType));
	}
	///<summary>
	/// Overrides base GenerateCertificate.
	///</summary>
	///<param name="issuerName">The value this certificate will use for the issuer name.</param>
	///<param name="subjectName">The value this certificate will use for the subject name.</param>
	///<param name="expirationDate">The expiration date to use for this certificate.</param>
	///<param name="key">The key to use for this certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate GenerateCertificate(
		string issuerName,
		string subjectName,
		System.DateTime expirationDate,
		AsymmetricKey key
	) {
		return GenerateCertificate<TlsCertificate, TlsFingerprint>(issuerName, subjectName, expirationDate, key, new TlsCertificate());
	}
	///<summary>
	/// Overrides base FromX509Certificate2.
	///</summary>
	///<param name="x509Certificate2">The X509Certificate2 certificate.</param>
	///<returns>
	/// A certificate object.
	///</returns>
	public static TlsCertificate FromX509Certificate2(
		System.Security.Cryptography.X509Certificates.X509Certificate2 x509Certificate2
	) {
		// The raw DER bytes of the X509Certificate2 are parsed into a TlsCertificate, which is
		// then passed on together with the original object.
		return FromX509Certificate2<TlsCertificate, TlsFingerprint>(x509Certificate2, ParseBytes(x509Certificate2.RawData));
	}
}
///<summary>
/// Represents a TLS certificate fingerprint, used in datagram (UDP) connections.
///</summary>
[System.Runtime.InteropServices.ComVisible(true)]
public class TlsFingerprint : Fingerprint {
	///<summary>
	/// Create a TlsFingerprint.
	///</summary>
	///<param name="algorithm">The algorithm used to generate the fingerprint value.</param>
	///<param name="value">The fingerprint value.</param>
	public TlsFingerprint(
		string algorithm,
		string value
	) : base(algorithm, value) {
	}
}
///<summary>
/// Represents a group of three items.
///</summary>
///<param name="T1">The first item type.</param>
///<param name="T2">The second item type.</param>
///<param name="T3">The third item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class Triple<T1, T2, T3> {
	///<summary>
	/// Gets the first item in the tuple.
	///</summary>
	public T1 Item1 { get; private set; }
	///<summary>
	/// Gets the second tiem in the tuple.
	///</summary>
	public T2 Item2 { get; private set; }
	///<summary>
	/// Gets the third tiem in the tuple.
	///</summary>
	public T3 Item3 { get; private set; }
	///<summary>
	/// Create a Tuple.
	///</summary>
	///<param name="item1">The first item.</param>
	///<param name="item2">The second item.</param>
	///<param name="item3">The third item.</param>
	public Triple(
		T1 item1,
		T2 item2,
		T3 item3
	) {
		Item1 = item1;
		Item2 = item2;
		Item3 = item3;
	}
}
///<summary>
/// Represents an item.
///</summary>
///<param name="T">The item type.</param>
[System.Runtime.InteropServices.ComVisible(true)]
public class Unit<T> {
	///<summary>
	/// Gets the value
	///</summary>
	public T Item { get; private set; }
	///<summary>
	/// Create a Unit.
	///</summary>
	///<param name="item">The item whose value to wrap.</param>
	public Unit(
		T item
	) {
		Item = item;
	}
}
///<summary>
/// Represents a log provider that logs to the console.
///</summary>
[System.Runtime.InteropServices.ComVisible(true)]
public class ConsoleLogProvider : LogProvider {
	private object ConsoleLock = new object();
	private bool _Colorize = true;
	///<summary>
	/// Create a ConsoleLogProvider.
	///</summary>
	public ConsoleLogProvider() : this(LogLevel.Info) { }
	///<summary>
	/// Create a ConsoleLogProvider.
	///</summary>
	///<param name="level">The level to log.</param>
	public ConsoleLogProvider(
		LogLevel level
	) {
		Level = level;
	}
	///<summary>
	/// Log an event.
	///</summary>
	///<param name="logEvent">The event to log.</param>
	protected override void DoLog(
		LogEvent logEvent
	) {
		var text = GenerateLogLine(logEvent);
		if (Colorize) {
			// The color change, the write and the reset happen under one lock. This keeps two
			// threads using this provider from mixing up each other's colors.
			lock (ConsoleLock) {
				System.Console.BackgroundColor = GetBackgroundColor(logEvent.Level);
				System.Console.ForegroundColor = GetForegroundColor(logEvent.Level);
				System.Console.WriteLine(text);
				// Colors are reset after every line, so text written to the console by other code
				// does not inherit the log colors.
				System.Console.ResetColor();
			}
		}
		else {
			// Without colors, no console state is changed, so no lock is taken.
			System.Console.WriteLine(text);
		}
	}
	///<summary>
	/// Gets and sets whether or not to log with colors. Defaults to true.
	///</summary>
	public bool Colorize {
		get {
			return _Colorize;
		}
		set {
			_Colorize = value;
		}
	}
	///<summary>
	/// Get the background color to use for the specified log level.
	///</summary>
	///<param name="level">The level.</param>
	///<returns>
	/// The console background color.
	///</returns>
	private System.ConsoleColor GetBackgroundColor(
		LogLevel level
	) {
		switch (level) {
		// Only Fatal changes the background, giving white text on red. Every other level keeps a
		// black background.
		case LogLevel.Fatal:
			return System.ConsoleColor.Red;
		}
		return System.ConsoleColor.Black;
	}
	///<summary>
	/// Get the foreground color to use for the specified log level.
	///</summary>
	///<param name="level">The level.</param>
	///<returns>
	/// The console foreground color.
	///</returns>
	private System.ConsoleColor GetForegroundColor(
		LogLevel level
	) {
		switch (level) {
		case LogLevel.Verbose:
			return System.ConsoleColor.Gray;
		case LogLevel.Debug:
			return System.ConsoleColor.Green;
		case LogLevel.Info:
			return System.ConsoleColor.White;
		case LogLevel.Warn:
			return System.ConsoleColor.Yellow;
		case LogLevel.Error:
			return System.ConsoleColor.Red;
		case LogLevel.Fatal:
			return System.ConsoleColor.White;
		// Any level not listed, including values outside the enum, falls back to white.
		default:
			return System.ConsoleColor.White;
		}
	}
}
}
