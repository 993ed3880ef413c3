using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace HTMP3L.GUI
{
	/// <summary>
	/// User control modifying value of the <see cref='HTMLOption'/> it represents.
	/// </summary>
	internal abstract class HTMLOptionControl : UserControl
	{
		/// <summary>
		/// Public copies of the private constants, so the dialog can lay out rows and buttons from
		/// the same width and spacing the control uses.
		/// </summary>
		public static readonly int Width = c_width;
		public static readonly int VerticalSpacing = c_verticalSpacing;

		private const int c_width = 416, c_height = 20;
		private const int c_labelWidth = 176;
		/// <summary>
		/// Box width fills the row after the label and an 8-pixel gap: 416 - 176 - 8 = 232.
		/// </summary>
		private const int c_boxWidth = c_width - c_labelWidth - 8;
		private const int c_verticalSpacing = 4;

		/// <summary>
		/// Initializes an instance that represents given <see cref='HTMLOption'/>.
		/// </summary>
		/// <param name="option">
		/// An <see cref='HTMLOption'/>.
		/// </param>
		protected HTMLOptionControl(HTMLOption option)
		{
			m_option = option;

			Label label = new Label();
			label.Anchor = AnchorStyles.Left;
			// Only the size is applied here; the label keeps its default location at the panel's
			// left edge.
			label.SetBounds(0, 0, c_labelWidth, c_height, BoundsSpecified.Size);
			label.Text = option.Description;
			label.TextAlign = ContentAlignment.MiddleLeft;

			Panel panel = new Panel();
			panel.SetBounds(c_labelWidth + 8, 0, c_boxWidth, c_height);
			// Exposed before PutControls runs so derived classes can fill the panel during base
			// construction, before their own constructors have run.
			PanelControls = panel.Controls;

			PutControls();

			// Assigning the default after PutControls lets the OptionChanged override reach the
			// child controls it updates.
			this.Value = option.DefaultValue;

			this.Controls.AddRange(new Control[] {label, panel});
		}

		/// <summary>
		/// Gets the default size.
		/// </summary>
		protected override Size DefaultSize
		{
			get {return new Size(c_width, c_height);}
		}

		/// <summary>
		/// Gets a collection of child controls that can be used by derived classes.
		/// </summary>
		protected readonly Control.ControlCollection PanelControls;

		/// <summary>
		/// Gets the <see cref='HTMLOption'/> object represented by this instance.
		/// </summary>
		public HTMLOption Option
		{
			get {return m_option;}
		}

		/// <summary>
		/// Gets or sets the current value of this option.  The value must be of the correct
		/// type for properties.
		/// </summary>
		public virtual IHTMLOptionValue Value
		{
			get {return m_value;}
			set
			{
				// The option decides whether the new value differs and stores it; the event fires
				// only when it reports a change.
				if(m_option.AssignValue(ref m_value, value))
					OnOptionChanged(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Creates a suitable <see cref='HTMLOptionControl'/> object to manage the specified option.
		/// </summary>
		/// <param name="option">
		/// An <see cref='HTMLOption'/> object, specifying the option that is being managed.
		/// </param>
		/// <returns>
		/// An appropriate <see cref='HTMLOptionControl'/> object for the specified option.
		/// </returns>
		public static HTMLOptionControl Create(HTMLOption option)
		{
			Type type = option.ValueType;
			if(type == typeof(HTMLColor))
				return new HTMLColorControl(option);
			if(type == typeof(HTMLLinkTextDeco))
				return new HTMLLinkTextDecoControl(option);
			// Options whose value type has no matching control yield null, and the dialog skips
			// them.
			return null;
		}

		/// <summary>
		/// Resets the current value of this option to its default value.
		/// </summary>
		public void ResetValue()
		{
			// Null is passed on to the option's AssignValue; ResetValue depends on it being taken
			// as the default.
			this.Value = null;
		}

		/// <summary>
		/// Raised when the value of <see cref='Value'/> property is changed.
		/// </summary>
		public event EventHandler OptionChanged;

		/// <summary>
		/// Puts instances of necessary controls into the <see cref='PanelControls'/> collection.
		/// </summary>
		protected abstract void PutControls();

		/// <summary>
		/// Raises the <see cref='OptionChanged'/> event.
		/// </summary>
		/// <param name="e">
		/// An <see cref='EventArgs'/> object, specifying event's data.
		/// </param>
		protected virtual void OnOptionChanged(EventArgs e)
		{
			EventHandler eh = this.OptionChanged;
			if(eh != null)
				eh(this, e);
		}

		private readonly HTMLOption m_option;
		private IHTMLOptionValue m_value;
	}

	internal class HTMLLinkTextDecoControl : HTMLOptionControl
	{
		public HTMLLinkTextDecoControl(HTMLOption entry) : base(entry)
		{}

		/// <summary>
		/// Radio buttons were added in index order, so the value's integer form selects the
		/// matching button.
		/// </summary>
		protected override void OnOptionChanged(EventArgs e)
		{
			((RadioButton)this.PanelControls[((HTMLLinkTextDeco)this.Value).ToInt32()]).Checked = true;
			base.OnOptionChanged(e);
		}

		protected override void PutControls()
		{
			string[] buttonNames = {"&Default", "&Underline", "&None"};

			int x = 0;
			// TabIndex doubles as the value index read back in Button_Click, so the order of names
			// must match the value's integers.
			for(int i = 0; i < buttonNames.Length; ++i)
			{
				RadioButton rb = new RadioButton();
				rb.Click += Button_Click;
				rb.FlatStyle = FlatStyle.Popup;
				rb.TabIndex = i;
				rb.Text = buttonNames[i];
				rb.SetBounds(x, 0, 80, 20);
				x += 80;
				PanelControls.Add(rb);
			}
		}

		private void Button_Click(object sender, EventArgs e)
		{
			this.Value = HTMLLinkTextDeco.FromInt32(((RadioButton)sender).TabIndex);
		}
	}

	internal class HTMLColorControl : HTMLOptionControl
	{
		public HTMLColorControl(HTMLOption entry) : base(entry)
		{}

		/// <summary>
		/// Releases this control's share of the color dialog, which may be held by sibling color
		/// controls too.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			ClearColorDialog();
			base.Dispose(disposing);
		}

		protected override void OnOptionChanged(EventArgs e)
		{
			HTMLColor color = (HTMLColor)this.Value;
			bool isCustom = !color.IsDefault;
			RadioButton radio;
			Label lab = m_colorLab;
			if(isCustom)
			{
				radio = m_customButton;
				// The swatch is coloured only for a custom value; a default value hides it.
				lab.BackColor = color.ToDrawingColor();
			}
			else
			{
				radio = m_defaultButton;
			}
			m_colorBorderLab.Visible = isCustom;
			lab.Visible = isCustom;
			radio.Checked = true;
			base.OnOptionChanged(e);
		}

		/// <summary>
		/// The dialog is shared among siblings of one parent, so a new parent must not keep the old
		/// group's dialog.
		/// </summary>
		protected override void OnParentChanged(EventArgs e)
		{
			ClearColorDialog();
			base.OnParentChanged(e);
		}

		protected override void PutControls()
		{
			Label borderLab = new Label();
			Label colorLab = new Label();
			RadioButton customButton = new RadioButton();
			RadioButton defaultButton = new RadioButton();
			EventHandler clickHandler = new EventHandler(ClickHandler);

			borderLab.BackColor = Color.Black;
			borderLab.Click += clickHandler;
			borderLab.Cursor = Cursors.Hand;
			// The black border label is an ellipse one pixel larger on each side than the swatch
			// ellipse, leaving a thin outline around the colour.
			GraphicsPath path = new GraphicsPath();
			path.AddEllipse(4, 1, 63, 17);
			borderLab.Region = new Region(path);
			path.Dispose();
			borderLab.SetBounds(80*2, 0, 72, 20);

			// The swatch is disabled so clicks fall through to the border label behind it at the
			// same bounds, which opens the picker.
			colorLab.Enabled = false;
			path = new GraphicsPath();
			path.AddEllipse(5, 2, 61, 15);
			colorLab.Region = new Region(path);
			path.Dispose();
			colorLab.SetBounds(80*2, 0, 72, 20);

			customButton.Click += clickHandler;
			customButton.FlatStyle = FlatStyle.Popup;
			customButton.SetBounds(80, 0, 72, 20);
			customButton.Text = "&Custom...";

			defaultButton.Click += clickHandler;
			defaultButton.FlatStyle = FlatStyle.Popup;
			defaultButton.SetBounds(0, 0, 72, 20);
			defaultButton.Text = "&Default";

			// The swatch is added before the border label, so it sits on top in z-order.
			PanelControls.AddRange(
				new Control[] {defaultButton, customButton, colorLab, borderLab});

			m_colorBorderLab = borderLab;
			m_colorLab = colorLab;
			m_customButton = customButton;
			m_defaultButton = defaultButton;
		}

		private void ClearColorDialog()
		{
			SharedColorDialog colorDialog = m_colorDialog;
			if(colorDialog != null)
			{
				colorDialog.RemoveReference();
				m_colorDialog = null;
			}
		}

		private void ClickHandler(object sender, EventArgs e)
		{
			RadioButton defaultButton = m_defaultButton;
			// Choosing default never opens the picker.
			if(sender == defaultButton)
			{
				this.Value = HTMLColor.Default;
				return;
			}

			HTMLColor oldColor = (HTMLColor)this.Value;
			bool useDefaultColor = oldColor.IsDefault;
			// Clicking Custom while a custom colour is set only shows the swatch; the picker opens
			// from Custom only when the value is still default, or from the swatch.
			if(useDefaultColor || sender == m_colorBorderLab)
			{
				ColorDialog colorDialog = GetColorDialog();
				if(useDefaultColor == false)
					colorDialog.Color = oldColor.ToDrawingColor();
				if(colorDialog.ShowDialog(this.Parent) == DialogResult.OK)
					this.Value = HTMLColor.FromDrawingColor(colorDialog.Color);
				else if(useDefaultColor)
					defaultButton.Checked = true;
			}
		}

		/// <summary>
		/// Reuses a dialog already held by any color control on the same parent, so custom colours
		/// picked in one carry over to the others.
		/// </summary>
		private SharedColorDialog GetColorDialog()
		{
			SharedColorDialog dialog = m_colorDialog;
			if(dialog == null)
			{
				foreach(Control c in this.Parent.Controls)
				{
					HTMLColorControl cc = c as HTMLColorControl;
					if(cc != null)
					{
						dialog = cc.m_colorDialog;
						if(dialog != null)
						{
							// Each holder adds a reference; a newly created dialog starts at one
							// for its creator.
							dialog.AddReference();
							break;
						}
					}
				}
				if(dialog == null)
				{
					dialog = new SharedColorDialog();
					dialog.FullOpen = true;
				}
				m_colorDialog = dialog;
			}
			return dialog;
		}

		private Label m_colorBorderLab;
		private Label m_colorLab;
		private SharedColorDialog m_colorDialog;
		private RadioButton m_customButton;
		private RadioButton m_defaultButton;

		/// <summary>
		/// Disposed only when the last control holding it releases it.
		/// </summary>
		private class SharedColorDialog : ColorDialog
		{
			private int m_refCount = 1;

			public void AddReference()
			{
				System.Threading.Interlocked.Increment(ref m_refCount);
			}

			public void RemoveReference()
			{
				if(System.Threading.Interlocked.Decrement(ref m_refCount) == 0)
					Dispose();
			}
		}
	}
}
