using System;
using System.Reflection;
using System.Collections;
using System.Globalization;

using System.ComponentModel;
using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace HTMP3L {
    /// <summary>
    /// Represents an HTML option (i.e. the value type, the ID, the name, the description).
    /// </summary>
	public class HTMLOption {
		//------------------------------
		/// <summary>
		/// Holds an array of supported options.
		/// </summary>
		private static readonly HTMLOption[] c_options = MakeOptions();


	    /// <summary>
	    /// Gets the supported option count.
		/// </summary>
		public static readonly int AllCount = c_options.Length;


		/// <summary>
		/// Gets a collection of all options.
		/// </summary>
		public static readonly ICollection AllOptions = new Collection();


        /// <summary>
        /// Gets the default option value.
        /// </summary>
		public readonly IHTMLOptionValue DefaultValue;


		/// <summary>
	    /// Gets the option description without dependencies.
		/// </summary>
		public readonly string Description;


	    /// <summary>
	    /// Gets the option identifier enumeratee.
		/// </summary>
		public readonly HTMLOptionID ID;


		/// <summary>
	    /// Gets a value indicating whether the option is an integer.
		/// </summary>
		public bool IsInt32Encodable {
		  get {
		    return (DefaultValue is IInt32EncodableHTMLOptionValue);
		  }
		}


		/// <summary>
	    /// Gets a value indicating whether the option is a string.
		/// </summary>
		public bool IsStringEncodable {
		  get {
		    return (DefaultValue is IStringEncodableHTMLOptionValue);
		  }
		}


		/// <summary>
	    /// Gets the option name without dependencies.
		/// </summary>
		public string Name {
		  get {
		    return ID.ToString();
		  }
		}


		/// <summary>
	    /// Gets the option value type.
		/// </summary>
		public Type ValueType {
		  get {
		    return DefaultValue.GetType();
		  }
	    }


	    //------------------------------
	    /// <summary>
	    /// Assigns the specified rhs value to the specified lhs value
		/// considering the value checking of this object.
		/// </summary>
		/// <returns>True if the new value is to be used.</returns>
		/// <exception cref="ArgumentException"><i>rhs</i> is not supported for this option.</exception>
	    public bool AssignValue(ref IHTMLOptionValue lhs, IHTMLOptionValue rhs) {
	      rhs = TransformValue(rhs);

	      // The check relies on value equality of the boxed struct values. An unchanged value
	      // returns false, so no change event is raised.
	      if (rhs.Equals(lhs))
	        return false;

	      lhs = rhs;
	      return true;
	    }


	    /// <summary>
	    /// Decodes the specified value.
		/// </summary>
		/// <exception cref="ArgumentNullException"><i>value</i> is a null reference.</exception>
		/// <exception cref="ArgumentException"><i>value</i> is not supported or, when
		/// it's <c>string</c>, it's invalid in regard of its <c>FromString</c>.</exception>
		public IHTMLOptionValue Decode(object value) {
		  if (value == null)
			throw new ArgumentNullException("value");

          string methodName;

		  //----------------------------
		  if (value is System.Int32) {
			if (! IsInt32Encodable)
              return null;

			methodName = "FromInt32";

		  } else if (value is string) {
		    if (! IsStringEncodable)
              return null;

			methodName = "FromString";
		  } else
		    throw new ArgumentException(null, "value");

		  //----------------------------
		  IHTMLOptionValue r;

		  try {
		    // This reflects on a public static FromInt32 or FromString on the value type. If that
		    // method is missing, GetMethod returns null and Invoke throws NullReferenceException.
		    MethodInfo fromMeth = ValueType.GetMethod(methodName);
		    r = (IHTMLOptionValue) fromMeth.Invoke(null, new object[] {value});

		  } catch (TargetInvocationException x) {
		    Exception e = x.InnerException;

		    // An ArgumentException from the factory means an invalid value and becomes null. Other
		    // exceptions are rethrown unwrapped, which loses their original stack trace.
		    if (e is ArgumentException)
		      r = null;
		    else
		      throw e;
		  }

		  return r;
		}


	    //------------------------------
	    /// <summary>
	    /// Gets the instance of this type with the specified ID
		/// or null if the specified ID is invalid.
		/// </summary>
		public static HTMLOption FromID(HTMLOptionID id) {
		  return (HTMLOption) c_idMap[id];
		}


	    /// <summary>
	    /// Gets the instance of this type with the specified name
		/// or null if the specified name is invalid.
		/// </summary>
        /// <exception cref="ArgumentNullException"><i>name</i> is a null reference.</exception>
		public static HTMLOption FromName(string name) {
		  if (name == null)
              throw new ArgumentNullException("name");

	      return (HTMLOption) c_nameMap[name];
		}


	    //------------------------------
	    /// <summary>
	    /// Gets the name of this option.
	    /// </summary>
	    public override string ToString() {
	      return Name;
	    }


	    /// <summary>
	    /// Gets the specified value or the default value of this option if
		/// the specified one is a null reference.
		/// </summary>
		/// <exception cref="ArgumentException">
        /// The specified value is not supported for this option.
		/// </exception>
		public IHTMLOptionValue TransformValue(IHTMLOptionValue value) {
		  if (value == null)
		    return DefaultValue;

		  // The value must be of the option's exact default type, not a derived or other type.
		  if (value.GetType() != ValueType)
			throw new ArgumentException(null, "value");

		  return value;
	    }


		//------------------------------
		/// <summary>
		/// Initializes a new instance with the specified parameters.
		/// </summary>
		private HTMLOption(HTMLOptionID id, string description, IHTMLOptionValue defaultValue) {
		  ID = id;
		  Description = description;
		  DefaultValue = defaultValue;
		  // Index is the position in c_options only because each option is created exactly once,
		  // in array order, during static initialization.
		  Index = g_nextIndex++;
		}


		//------------------------------
		/// <summary>
		/// Initializes the global set array.
		/// </summary>
		private static HTMLOption[] MakeOptions() {
			HTMLColor c = HTMLColor.Default;

		    return new HTMLOption[] {
			  new HTMLOption(HTMLOptionID.BackgroundColor, "Background color", c),
		      new HTMLOption(HTMLOptionID.TextColor, "Text color", c),
		      new HTMLOption(HTMLOptionID.LinkColor, "Normal link color", c),
		      new HTMLOption(HTMLOptionID.VisitedLinkColor, "Visited link color", c),
		      new HTMLOption(HTMLOptionID.HoverLinkColor, "Hover link color", c),
		      new HTMLOption(HTMLOptionID.ActiveLinkColor, "Active link color", c),
			  new HTMLOption(HTMLOptionID.LinkTextDeco, "Link text decoration", HTMLLinkTextDeco.Default)
            };
		}


		/// <summary>
		/// Initializes the ID map.
		/// </summary>
		private static Hashtable MakeIDMap() {
          Hashtable m = new Hashtable(AllCount);

          foreach (HTMLOption option in c_options)
            m.Add(option.ID, option);

		  return m;
		}


		/// <summary>
		/// Initializes the name map.
		/// </summary>
		private static Hashtable MakeNameMap() {
		  CultureInfo ci = CultureInfo.InvariantCulture;

          // Name lookups ignore case in the invariant culture, so "textcolor" finds TextColor.
          Hashtable m = new Hashtable(AllCount, new CaseInsensitiveHashCodeProvider(ci),
			new CaseInsensitiveComparer(ci));

          foreach (HTMLOption option in c_options)
            m.Add(option.Name, option);

		  return m;
		}


		//------------------------------
		/// <summary>
		/// A readonly collection of options.
		/// </summary>
		private class Collection : ICollection {
		  //------------------------------
		  public int Count {
			get {
			  return AllCount;
			}
		  }

		  public bool IsSynchronized {
			get {
			  return true;
			}
		  }

		  public object SyncRoot {
		    get {
              return this;
              }
              }


          //------------------------------
          public void CopyTo(Array array, int index) {
            c_options.CopyTo(array, index);
		  }


		  public IEnumerator GetEnumerator() {
		    return c_options.GetEnumerator();
		  }
		}


		//------------------------------
		/// <summary>
		/// Holds a unique index used for array-based operations.
		/// </summary>
		internal readonly int Index;


		/// <summary>
		/// Holds the value of the next created option's <c>Index</c>.
		/// </summary>
		private static int g_nextIndex;


        /// <summary>
        /// Holds the ID map.
        /// </summary>
		private static readonly Hashtable c_idMap = MakeIDMap();


        /// <summary>
        /// Holds the name map.
        /// </summary>
		private static readonly Hashtable c_nameMap = MakeNameMap();
    }
}
