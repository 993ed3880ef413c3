namespace Microsoft.Win32 {
	using System;
	using System.Collections;

	public enum RegistryBrowseMode
	{
		ReadOnly, ReadWrite, ReadWriteCreate,
	}
	
	/// Lets you browse through the registry, stopping where you are and continue from there, then going back to where you where.
	public sealed class RegistryBrowser : MarshalByRefObject, IDisposable
	{
		private RegistryKey m_key;
		private readonly Stack m_keys;
		private object m_lastObject;
		private RegistryBrowseMode m_mode;

		public RegistryBrowser() : this(null) {
		}

		public RegistryBrowser(RegistryKey key) : this(key,
			RegistryBrowseMode.ReadOnly) {
		}

		public RegistryBrowser(RegistryBrowseMode mode) : this(null, mode) {
		}

		public RegistryBrowser(RegistryKey key, RegistryBrowseMode mode) {
			// Only the three defined modes are accepted.
			if (IsInvalidMode(mode)) {
				throw new ArgumentOutOfRangeException("mode");
			}
			m_key = key;
			m_mode = mode;
			m_keys = new Stack();
		}

		public RegistryKey CurrentKey {
			get { return m_key; }
			// The previous key is closed, not pushed, so it cannot be browsed back to.
			set {
				RegistryKey current = m_key;
				if (current != null) {
					current.Close();
				}
				m_key = value;
			}
		}

		public bool LastBoolean {
			get {
				object o = m_lastObject;
				if (o is bool) {
					return (bool)o;
				}
				throw new InvalidOperationException();
			}
		}

		public int LastInt32 {
			get {
				object o = m_lastObject;
				if (o is int) {
					return (int)o;
				}
				throw new InvalidOperationException();
			}
		}

		public object LastObject {
			get { return m_lastObject; }
		}

		public string LastString {
			get {
				string s = m_lastObject as string;
				if (s != null) {
					return s;
				}
				throw new InvalidOperationException();
			}
		}

		public RegistryBrowseMode Mode {
			get { return m_mode; }
			set {
				if (IsInvalidMode(value)) {
					throw new ArgumentOutOfRangeException();
				}
				m_mode = value;
			}
		}

		/// <summary>
		/// Closes the current key before restoring the previous one.
		/// </summary>
		public void BrowseBack() {
			Stack keys = m_keys;
			if (keys.Count == 0) {
				throw new InvalidOperationException();
			}
			RegistryKey k = m_key;
			if (k != null) {
				k.Close();
			}
			m_key = (RegistryKey)keys.Pop();
		}

		public RegistryKey BrowseIn(string subKeyName) {
			return BrowseIn(subKeyName, m_mode);
		}
		
		public RegistryKey BrowseIn(string subKeyName,
			RegistryBrowseMode mode) {
			if (subKeyName == null) {
				throw new ArgumentNullException("subKeyName");
			}
			RegistryKey k = m_key;
			if (k == null) {
				throw new InvalidOperationException();
			}
			RegistryKey sub;
			// Security denial returns null and leaves the position unchanged; other errors
			// propagate.
			try {
				switch (mode)
				{
				case RegistryBrowseMode.ReadWriteCreate:
					sub = k.CreateSubKey(subKeyName);
					break;
				case RegistryBrowseMode.ReadOnly:
				case RegistryBrowseMode.ReadWrite:
					sub = k.OpenSubKey(subKeyName,
						mode == RegistryBrowseMode.ReadWrite);
					break;
				default:
					throw new ArgumentOutOfRangeException("mode"); 
				}
				// A missing subkey in read modes yields null without moving.
				if (sub != null) {
					m_keys.Push(k);
					m_key = sub;
				}
			}
			catch (Exception e) {
				if (e is System.Security.SecurityException) {
					sub = null;
				}
				else {
					throw;
				}
			}
			return sub;
		}

		/// Mothballs whatever key we were positioned on and moves location to <paramref name="key"/>. This can be useful for implementing browse-back buttons.
		public void BrowseTo(RegistryKey key) {
			RegistryKey current = m_key;
			if (current != null) {
				m_keys.Push(current);
			}
			m_key = key;
		}

		public void ClearLastObject() {
			m_lastObject = null;
		}

		/// <summary>
		/// Closes the current key and then every stacked key, leaving the browser empty but
		/// reusable.
		/// </summary>
		public void Close() {
			Stack keysStack = m_keys;
			RegistryKey key = m_key;
			m_key = null;
			while (true) {
				if (key != null) {
					key.Close();
				}
				if (keysStack.Count == 0) {
					return;
				}
				key = (RegistryKey)keysStack.Pop();
			}
		}

		public bool ReadBoolean(string name) {
			return ReadBoolean(name, false);
		}

		public bool ReadBoolean(string name, bool defaultValue) {
			if (!TestBoolean(name)) {
				return defaultValue;
			}
			return LastBoolean;
		}

		public int ReadInt32(string name) {
			return ReadInt32(name, 0);
		}

		public int ReadInt32(string name, int defaultValue) {
			if (!TestInt32(name)) {
				return defaultValue;
			}
			return LastInt32;
		}

		public string ReadString(string name) {
			// Non-string values read as null, so they fall back to the default.
			string value = GetRegValue(name) as string;
			m_lastObject = value;
			return value;
		}

		public string ReadString(string name, string defaultValue) {
			string value = ReadString(name);
			if (value == null) {
				value = defaultValue;
			}
			return value;
		}

		public void Reset() {
			Close();
			m_lastObject = null;
		}

		/// Tests if an int32 value with the name <paramref name="name"/> can be found. True if it is, false if not or there's any other type stored with that name. Also stores it as a boolean, so it can be retrieved with <see cref="LastBoolean"/>.
		public bool TestBoolean(string name) {
			return TestRegDword(name, true);
		}
		
		/// Tests if an int32 value with the name <paramref name="name"/> can be found. True if it is, false if not or there's any other type stored with that name. Also stores it, so it can be retrieved with <see cref="LastInt32"/>.
		public bool TestInt32(string name) {
			return TestRegDword(name, false);
		}

		/// Tests if a string value with the name <paramref name="name"/> can be found by just checking if we can read it.
		public bool TestString(string name) {
			return ReadString(name) != null;
		}

		public bool WriteBoolean(string name, bool value) {
			// Booleans are stored as DWORD 1 or 0, which TestBoolean reads back as non-zero true.
			return WriteObject(name, value ? 1 : 0, value);
		}

		public bool WriteInt32(string name, int value) {
			return WriteObject(name, value, value);
		}

		public bool WriteString(string name, string value) {
			if (value == null) {
				throw new ArgumentNullException("value");
			}
			return WriteObject(name, value, value);
		}

		/// <summary>
		/// Finalizer closes keys left open if Dispose was never called.
		/// </summary>
		~RegistryBrowser() {
			Close();
		}

		private object GetRegValue(string name) {
			RegistryKey k = m_key;
			if (k == null) {
				throw new InvalidOperationException();
			}
			try {
				return k.GetValue(name);
			}
			catch (Exception e) {
				if (!(e is System.Security.SecurityException)) {
					throw;
				}
			}
			return null;
		}
		
		void IDisposable.Dispose() {
			Close();
		}

		private static bool IsInvalidMode(RegistryBrowseMode mode) {
			return mode < RegistryBrowseMode.ReadOnly || mode > RegistryBrowseMode.ReadWriteCreate;
		}

		private bool TestRegDword(string name, bool booleanize) {
			object value = GetRegValue(name);
			// Only DWORD values arrive as int; QWORD or string values fail the test.
			if (value is int) {
				m_lastObject = booleanize ? ((int)value != 0) : value;
				return true;
			}
			m_lastObject = null;
			return false;
		}
		
		private bool WriteObject(string name, object value, object lastObject) {
			RegistryKey k = m_key;
			if (k == null) {
				throw new InvalidOperationException();
			}
			try {
				k.SetValue(name, value);
			}
			catch (Exception e) {
				if (!(e is System.Security.SecurityException)) {
					throw;
				}
				// A denied write clears the last value and returns false.
				lastObject = null;
			}
			m_lastObject = lastObject;
			return lastObject != null;
		}
	}
}
