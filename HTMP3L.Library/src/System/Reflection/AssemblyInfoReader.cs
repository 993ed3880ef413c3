using System;
using System.Reflection;

using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace System.Reflection {
	/// <summary>
	/// Reads information about an assembly and allows access
	/// to this information through public properties.
	/// </summary>
	public class AssemblyInfoReader {
		//------------------------------
		/// <summary>
		/// Initializes a new instance that accesses the current application's entry assembly.
		/// </summary>
		public AssemblyInfoReader() {
		  // GetEntryAssembly can return null when the process was not started from a managed
		  // executable; members that use m_assembly would then throw.
		  m_assembly = Assembly.GetEntryAssembly();
		}


		/// <summary>
		/// Initializes a new instance that accesses the specified assembly.
		/// </summary>
		/// <param name="assembly">An assembly.</param>
		/// <exception cref="ArgumentNullException"><i>assembly</i> is a null reference.</exception>
		public AssemblyInfoReader(Assembly assembly) {
		  if (assembly == null)
			throw new ArgumentNullException("assembly");

		  m_assembly = assembly;
		}


		//------------------------------
		/// <summary>
		/// Gets the assembly's company.
		/// </summary>
		public virtual string Company {
		  get {
            Attribute a = GetOneAttribute(typeof(AssemblyCompanyAttribute));

			// Returns null when the assembly has no company attribute.
			return (a == null) ? null :
			  ((AssemblyCompanyAttribute) a).Company;
		  }
		}


		/// <summary>
		/// Gets the assembly's name.
		/// </summary>
		public virtual string Name {
		  get {
			return m_assembly.GetName().Name;
		  }
		}


		/// <summary>
		/// Gets the assembly's title.
		/// </summary>
		public virtual string Title {
		  get {
            Attribute a = GetOneAttribute(typeof(AssemblyTitleAttribute));

			return (a == null) ? null :
			  ((AssemblyTitleAttribute) a).Title;
		  }
		}


		/// <summary>
		/// Gets the assembly's title with parts of its version's components appended.
		/// </summary>
		public virtual string TitleWithVersion {
		  get {
			Version v = m_assembly.GetName().Version;

			// The char operands are promoted to string by the preceding string concatenation. A
			// null Title yields a leading space.
			return Title + ' ' + v.Major + '.' +
                                 v.Minor;
		  }
		}


		/// <summary>
		/// Gets the underlying assembly.
		/// </summary>
		protected Assembly Assembly {
		  get {
			return m_assembly;
		  }
		}


		//------------------------------
		private Attribute GetOneAttribute(Type attributeType) {
          // GetCustomAttribute throws AmbiguousMatchException if more than one attribute of this
          // type is present.
          return Attribute.GetCustomAttribute(m_assembly, attributeType);
		}


		//------------------------------
		private readonly Assembly m_assembly;
	}
}
