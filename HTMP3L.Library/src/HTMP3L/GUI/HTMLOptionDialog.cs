/*
 * Edits an HTMLOptionSet through a lazily built, fixed-size form that stacks one control for each
 * option HTMLOptionControl.Create supports, with OK, Cancel and Reset buttons underneath. The form
 * is kept and reused across ShowDialog calls until it is disposed. One Handler serves three
 * events, picking its action from the sender's Tag: form Load copies the set's values into the
 * controls, OK copies the controls back into the set, and Reset returns every control to its
 * default.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace HTMP3L.GUI
{
	/// <summary>
	/// Dialog for common options of generated HTML pages.
	/// </summary>
	public class HTMLOptionDialog : Component
	{
		private const int c_spacing = 8;
		private const int c_buttonHeight = 23;
		private const int c_buttonHorizontalSpacing = 6;
		private const int c_buttonWidth = 75;
		private const string c_cancelButtonText = "Cancel";
		private const string c_formText = "HTML Options";
		private const string c_okButtonText = "OK";
		private const string c_resetButtonText = "&Reset";

		private Form m_form;
		private HTMLOptionSet m_optionSet;

		/// <summary>
		/// Gets or sets the collection of options that are edited by this instance.
		/// </summary>
		public HTMLOptionSet OptionSet
		{
			get {return m_optionSet;}
			set {m_optionSet = value;}
		}

		/// <summary>
		/// Displays the <see cref='HTMLOptionDialog'/>.
		/// </summary>
		/// <returns>
		/// One of the <see cref='DialogResult'/> values.
		/// </returns>
		public DialogResult ShowDialog()
		{
			return ShowDialog(null);
		}

		/// <summary>
		/// Displays the <see cref='HTMLOptionDialog'/> with the specified owner.
		/// </summary>
		/// <param name="owner">
		/// Any object that implements <see cref='System.Windows.Forms.IWin32Window'/> that
		/// represents the top-level window that will own this form.
		/// </param>
		/// <returns>
		/// One of the <see cref='DialogResult'/> values.
		/// </returns>
		public DialogResult ShowDialog(IWin32Window owner)
		{
			// A cached form is reused; a new one is built only when none exists or it was
			// disposed, and a second ShowDialog while it is still visible throws.
			Form form = m_form;
			if(form == null || form.IsDisposed)
				m_form = form = CreateForm();
			else if(form.Visible)
				throw new InvalidOperationException();

			return form.ShowDialog(owner);
		}

		/// <include file='Inc.xml' path='doc/member[@name="Component.Dispose"]/*'/>
		protected override void Dispose(bool disposing)
		{
			if(disposing)
			{
				Form form = m_form;
				if(form != null)
				{
					form.Dispose();
					m_form = null;
				}
			}

			base.Dispose(disposing);
		}

		private Form CreateForm()
		{
			Button cancelButton = new Button();
			Button okButton = new Button();
			Button resetButton = new Button();
			Form form = new Form();
			EventHandler handler = new EventHandler(Handler);

			// Controls are stacked top-down from the top margin; options whose Create returns null
			// are skipped without taking space. For example, two controls 20 high with spacing 4
			// put the buttons at y = 8 + 24 + 24 = 56.
			int actualHeight = c_spacing;
			foreach(HTMLOption option in HTMLOption.AllOptions)
			{
				HTMLOptionControl control = HTMLOptionControl.Create(option);
				if(control != null)
				{
					control.SetBounds(
						c_spacing, actualHeight, 0, 0,
						BoundsSpecified.X | BoundsSpecified.Y);
					actualHeight += control.Height + HTMLOptionControl.VerticalSpacing;
					form.Controls.Add(control);
				}
			}

            // Buttons are placed right to left so that Reset's right edge lines up with the option
            // controls: Reset at 8 + 416 − 75 = 349, Cancel at 349 − 81 = 268, OK at 268 − 81 =
            // 187.
            int actualX = c_spacing + HTMLOptionControl.Width - c_buttonWidth;

			resetButton.Click += handler;
			resetButton.SetBounds(actualX, actualHeight, c_buttonWidth, c_buttonHeight);
			resetButton.Tag = OptionAction.Reset;
			resetButton.Text = c_resetButtonText;
			actualX -= c_buttonWidth + c_buttonHorizontalSpacing;

			// Cancel has no Tag or click handler; it only closes the dialog through its
			// DialogResult.
			cancelButton.DialogResult = DialogResult.Cancel;
			cancelButton.SetBounds(actualX, actualHeight, c_buttonWidth, c_buttonHeight);
			cancelButton.Text = c_cancelButtonText;
			actualX -= c_buttonWidth + c_buttonHorizontalSpacing;

			okButton.Click += handler;
			okButton.DialogResult = DialogResult.OK;
			okButton.SetBounds(actualX, actualHeight, c_buttonWidth, c_buttonHeight);
			okButton.Tag = OptionAction.Export;
			okButton.Text = c_okButtonText;

			form.AcceptButton = okButton;
			form.CancelButton = cancelButton;
			form.ClientSize = new Size(
				HTMLOptionControl.Width + 2 * c_spacing,
				actualHeight + c_buttonHeight + c_spacing);
			form.Controls.AddRange(new Control[] {okButton, cancelButton, resetButton});
			form.FormBorderStyle = FormBorderStyle.FixedDialog;
			form.Load += handler;
			form.MaximizeBox = false;
			form.MinimizeBox = false;
			form.ShowInTaskbar = false;
			// Form's Tag makes the Load event import values from the option set each time the form
			// is shown.
			form.Tag = OptionAction.Import;
			form.Text = c_formText;

			return form;
		}

		private enum OptionAction {Import, Export, Reset};

		private void Handler(object sender, EventArgs e)
		{
			OptionAction action = (OptionAction)((Control)sender).Tag;
			HTMLOptionSet optionSet = m_optionSet;
			// Without an option set, OK creates an empty one to export into, while Load and Reset
			// fall back to resetting the controls to defaults.
			if(optionSet == null)
			{
				if(action == OptionAction.Export)
					m_optionSet = optionSet = new HTMLOptionSet();
				else
					action = OptionAction.Reset;
			}
			// Iterates a copy of the control list, so any change to the form's collection during
			// the loop does not disturb the enumeration.
			foreach(Control c in new ArrayList(m_form.Controls))
			{
				HTMLOptionControl control = c as HTMLOptionControl;
				if(control != null)
				{
					switch(action)
					{
						case OptionAction.Import:
							control.Value = optionSet[control.Option];
							break;
						case OptionAction.Export:
							// An exception from the set's indexer is swallowed, so one rejected
							// value does not stop the remaining options from being exported.
							try
							{
								optionSet[control.Option] = control.Value;
							}
							catch
							{}
							break;
						case OptionAction.Reset:
							control.ResetValue();
							break;
					}
				}
			}
		}
	}
}
