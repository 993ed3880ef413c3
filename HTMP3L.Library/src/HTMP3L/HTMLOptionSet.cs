using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;

using System.ComponentModel;
using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace HTMP3L {
    /// <summary>
    /// Represents a set of HTML options for a web page.
	/// </summary>
	public class HTMLOptionSet {
		//------------------------------
		/// <summary>
		/// Initializes a new instance with all default values.
		/// </summary>
		public HTMLOptionSet() {
          // Each option's Index selects its slot in the array.
          IHTMLOptionValue[] values = new IHTMLOptionValue[HTMLOption.AllCount];

		  foreach (HTMLOption option in HTMLOption.AllOptions)
			values[option.Index] = option.DefaultValue;

          m_values = values;
		}


		/// <summary>
		/// Initializes a new instance with the values from the specified set.
		/// </summary>
        public HTMLOptionSet(HTMLOptionSet optionSet) {
		  // This is a shallow copy. The values are structs, so the copies do not share state.
		  m_values = (IHTMLOptionValue[]) optionSet.m_values.Clone();
        }


		//------------------------------
		/// <summary>
		/// Gets or sets the value of the <c>ActiveLinkColor</c> option.
		/// </summary>
		[HTMLOptionProperty(HTMLOptionID.ActiveLinkColor)]
		public HTMLColor ActiveLinkColor {
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          get {
			return (HTMLColor) ThisOption;
          }
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          set {
			ThisOption = value;
          }
		}


		/// <summary>
		/// Gets or sets the value of the <c>BackgroundColor</c> option.
		/// </summary>
		[HTMLOptionProperty(HTMLOptionID.BackgroundColor)]
		public HTMLColor BackgroundColor {
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          get {
			return (HTMLColor) ThisOption;
          }
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          set {
			ThisOption = value;
          }
		}


		/// <summary>
		/// Gets or sets the value of the <c>HoverLinkColor</c> option.
		/// </summary>
		[HTMLOptionProperty(HTMLOptionID.HoverLinkColor)]
		public HTMLColor HoverLinkColor {
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          get {
			return (HTMLColor) ThisOption;
          }
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          set {
			ThisOption = value;
          }
		}


		/// <summary>
		/// Gets or sets the value of the <c>LinkColor</c> option.
		/// </summary>
		[HTMLOptionProperty(HTMLOptionID.LinkColor)]
		public HTMLColor LinkColor {
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          get {
			return (HTMLColor) ThisOption;
          }
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          set {
			ThisOption = value;
          }
		}


		/// <summary>
		/// Gets or sets the value of the <c>LinkTextDeco</c> option.
		/// </summary>
		[HTMLOptionProperty(HTMLOptionID.LinkTextDeco)]
		public HTMLLinkTextDeco LinkTextDeco {
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          get {
			return (HTMLLinkTextDeco) ThisOption;
          }
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          set {
			ThisOption = value;
          }
		}


		/// <summary>
		/// Gets or sets the value of the <c>TextColor</c> option.
		/// </summary>
		[HTMLOptionProperty(HTMLOptionID.TextColor)]
		public HTMLColor TextColor {
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          get {
			return (HTMLColor) ThisOption;
          }
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          set {
			ThisOption = value;
          }
		}


		/// <summary>
		/// Gets or sets the value of the <c>VisitedLinkColor</c> option.
		/// </summary>
		[HTMLOptionProperty(HTMLOptionID.VisitedLinkColor)]
		public HTMLColor VisitedLinkColor {
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          get {
			return (HTMLColor) ThisOption;
          }
          [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
          set {
			ThisOption = value;
          }
		}


		//------------------------------
		/// <summary>
		/// Assigns the specified option value.
		/// </summary>
		/// <exception cref="ArgumentNullException">
        /// <i>option</i> is a null reference.
		/// </exception>
		public IHTMLOptionValue this[HTMLOption option] {
          get {
		    if (option == null)
		      throw new ArgumentNullException("option");

			return GetValue(option);
          }
          set {
		    if (option == null)
		      throw new ArgumentNullException("option");

			SetValue(option, value);
          }
		}


		/// <summary>
		/// Assigns the specified option value.
		/// </summary>
		/// <exception cref="ArgumentOutOfRangeException">
        /// <i>id</i> is an invalid ID.
		/// </exception>
		public IHTMLOptionValue this[HTMLOptionID id] {
		  get {
		    HTMLOption option = HTMLOption.FromID(id);

		    if (option == null)
		      throw new ArgumentOutOfRangeException("id", id, null);

			return GetValue(option);
		  }
		  set {
		    HTMLOption option = HTMLOption.FromID(id);

		    if (option == null)
		      throw new ArgumentOutOfRangeException("id", id, null);

			SetValue(option, value);
		  }
		}


		/// <summary>
		/// Assigns the specified option value.
		/// </summary>
		/// <exception cref="ArgumentNullException">
        /// <i>name</i> is a null reference.
		/// </exception>
		/// <exception cref="ArgumentException">
        /// <i>name</i> is an invalid name.
		/// </exception>
		public IHTMLOptionValue this[string name] {
		  get {
		    HTMLOption option = HTMLOption.FromName(name);

		    if (option == null)
		      throw new ArgumentException(null, "name");

			return GetValue(option);
		  }
		  set {
		    HTMLOption option = HTMLOption.FromName(name);

		    if (option == null)
		      throw new ArgumentException(null, "name");

			SetValue(option, value);
		  }
		}


		//------------------------------
		/// <summary>
		/// Occurs immediately after an option has been changed.
		/// </summary>
		public event HTMLOptionEventHandler OptionChanged;


		/// <summary>
		/// Fires the <see cref="OptionChanged"/> event.
		/// </summary>
		protected void OnOptionChanged(HTMLOptionEventArgs e) {
		  if (OptionChanged != null)
			OptionChanged(this, e);
		}


		//------------------------------
		/// <summary>
		/// Gets option with the specified ID or assigns a value to
		/// it if the set accesser is called, too.
		/// </summary>
		private IHTMLOptionValue ThisOption {
		  get {
			return GetValue(GetThisOption());
		  }
		  set {
			SetValue(GetThisOption(), value);
		  }
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		private static HTMLOption GetThisOption() {
		  MethodBase mi;

          int i = 0;

		  do {
            // The caller is found by walking the stack. Private frames, such as the ThisOption
            // accessor, are skipped until the public get_ or set_ method is reached. That method
            // is kept from inlining and tail calls, and this one from inlining, so that both
            // frames appear.
            mi = new StackFrame(++i).GetMethod();
		  } while (mi.IsPrivate);   //skip the accessor method

		  // Substring(4) drops the "get_" or "set_" accessor prefix to get the property name. Only
		  // attributed properties of this class work here.
		  return HTMLOption.FromID(((HTMLOptionPropertyAttribute) Attribute.GetCustomAttribute(
		    typeof(HTMLOptionSet).GetProperty(mi.Name.Substring(4)),
			typeof(HTMLOptionPropertyAttribute))).ID);
		}


		/// <summary>
		/// Gets the value for the specified option.
		/// </summary>
		private IHTMLOptionValue GetValue(HTMLOption option) {
		  return m_values[option.Index];
		}


		/// <summary>
		/// Assigns the specified value to the specified option.
		/// </summary>
		private void SetValue(HTMLOption option, IHTMLOptionValue value) {
		  // The new value is written into the array slot by ref, and the event fires only when it
		  // differs.
		  if (option.AssignValue(ref m_values[option.Index], value))
        	OnOptionChanged(new HTMLOptionEventArgs(option));
		}


        //------------------------------
		/// <summary>
		/// Represents an attribute that is placed on a property in this class
		/// so that <c>GetThisOption</c> can find out the option ID.
		/// </summary>
		[AttributeUsage(AttributeTargets.Property)]
		private class HTMLOptionPropertyAttribute : Attribute {
          //------------------------------
		  /// <summary>
          /// Holds the attribute's ID.
          /// </summary>
          public readonly HTMLOptionID ID;

		  /// <summary>
          /// Initializes a new instance with the specified ID.
          /// </summary>
          public HTMLOptionPropertyAttribute(HTMLOptionID id) {
            ID = id;
		  }
		}


		//------------------------------
        /// <summary>
        /// Holds this set's values.
        /// </summary>
        private readonly IHTMLOptionValue[] m_values;
    }
}
