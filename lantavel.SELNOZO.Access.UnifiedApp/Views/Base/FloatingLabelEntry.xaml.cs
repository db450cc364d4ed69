/*
 * A form field whose caption sits inside an entry as a placeholder and slides up, shrinks and
 * changes colour into a title once the field is focused or holds text. Bindable properties hold
 * the text, caption and entry settings, and their change handlers pass some of them on to the
 * inner EntryField or start the caption animation. Focus, text-change and unfocus handlers decide
 * which of the two label positions to animate to. When input is completed, the ReturnType decides
 * between focusing another named field and running the bound return command.
 */
using System;
using System.Threading.Tasks;

using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Views.Base
{
	public partial class FloatingLabelEntry : ContentView
	{
		/// <summary>
		/// Length in milliseconds of every caption animation: move, scale and colour fade.
		/// </summary>
		const uint _transitionTime = 100;

		/// <summary>
		/// Each change of Text runs HandleTextChanged, so setting the text from code or a binding
		/// also moves the caption when the entry is not focused.
		/// </summary>
		public static readonly BindableProperty TextProperty =
			BindableProperty.Create("Text", typeof(string), typeof(string), string.Empty, BindingMode.TwoWay, propertyChanged: HandleTextChanged);

		public static readonly BindableProperty TitleProperty =
			BindableProperty.Create("Title", typeof(string), typeof(string), string.Empty, BindingMode.TwoWay);

		public static readonly BindableProperty NextFocusElementNameProperty =
			BindableProperty.Create("NextFocusElementName", typeof(string), typeof(string), string.Empty, BindingMode.TwoWay);

		public static readonly BindableProperty IsPasswordProperty =
			BindableProperty.Create("IsPassword", typeof(bool), typeof(bool), false, BindingMode.TwoWay, propertyChanged: HandleIsPasswordChanged);

		public static readonly BindableProperty KeyboardProperty =
			BindableProperty.Create("Keyboard", typeof(Keyboard), typeof(Keyboard), null, BindingMode.TwoWay, propertyChanged: HandleKeyboardChanged);

		public static readonly BindableProperty ReturnTypeProperty =
			BindableProperty.Create("ReturnType", typeof(ReturnType), typeof(ReturnType), ReturnType.Default, BindingMode.TwoWay, propertyChanged: HandleReturnTypeChanged);

		public static readonly BindableProperty FontColorProperty =
			BindableProperty.Create("FontColor", typeof(Color), typeof(Color), default(Color), BindingMode.TwoWay, propertyChanged: HandleFontColorChanged);

		public static readonly BindableProperty FontDisabledColorProperty =
			BindableProperty.Create("FontDisabledColor", typeof(Color), typeof(Color), default(Color), BindingMode.TwoWay, propertyChanged: HandleFontDisabledColorChanged);

		public static readonly BindableProperty FontTransitionColorProperty =
			BindableProperty.Create("FontTransitionColor", typeof(Color), typeof(Color), default(Color), BindingMode.TwoWay, propertyChanged: HandleFontTransitionColorChanged);

		public static readonly BindableProperty ReturnCommandProperty =
			BindableProperty.Create("ReturnCommand", typeof(System.Windows.Input.ICommand), typeof(System.Windows.Input.ICommand), null, BindingMode.TwoWay, propertyChanged: HandleReturnCommandChanged);

		public static readonly BindableProperty ReturnCommandParameterProperty =
			BindableProperty.Create("ReturnCommandParameter", typeof(object), typeof(object), null, BindingMode.TwoWay, propertyChanged: HandleReturnCommandParameterChanged);

		public FloatingLabelEntry()
		{
			InitializeComponent();
		}	


		public Color FontTransitionColor
		{
			get { return (Color)GetValue(FontTransitionColorProperty); }
			set { SetValue(FontTransitionColorProperty, value); }
		}

		public Color FontColor
		{
			get { return (Color)GetValue(FontColorProperty); }
			set { SetValue(FontColorProperty, value); }
		}

		public Color FontDisabledColor
		{
			get { return (Color)GetValue(FontDisabledColorProperty); }
			// After storing the colour, the entry text is recoloured at once with FontColor or
			// FontDisabledColor, depending on whether the control is enabled now.
			set
			{
				SetValue(FontDisabledColorProperty, value);
				SetEnabled(IsEnabled);
			}
		}

		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		public string Title
		{
			get { return (string)GetValue(TitleProperty); }
			set { SetValue(TitleProperty, value); }
		}

		public string NextFocusElementName
		{
			get { return (string)GetValue(NextFocusElementNameProperty); }
			set { SetValue(NextFocusElementNameProperty, value); }
		}

		public bool IsPassword
		{
			get { return (bool)GetValue(IsPasswordProperty); }
			set { SetValue(IsPasswordProperty, value); }
		}

		public Keyboard Keyboard
		{
			get { return (Keyboard)GetValue(KeyboardProperty); }
			set { SetValue(KeyboardProperty, value); }
		}

		public ReturnType ReturnType
		{
			get { return (ReturnType)GetValue(ReturnTypeProperty); }
			set { SetValue(ReturnTypeProperty, value); }
		}

		public System.Windows.Input.ICommand ReturnCommand
		{
			get { return (System.Windows.Input.ICommand)GetValue(ReturnCommandProperty); }
			set { SetValue(ReturnCommandProperty, value); }
		}

		public object ReturnCommandParameter
		{
			get { return GetValue(ReturnCommandParameterProperty); }
			set { SetValue(ReturnCommandParameterProperty, value); }
		}

		static void HandleFontTransitionColorChanged(BindableObject bindable, object oldValue, object newValue)
		{
			(bindable as FloatingLabelEntry).FontTransitionColor = (Color)newValue;
		}

		static void HandleFontColorChanged(BindableObject bindable, object oldValue, object newValue)
		{
			(bindable as FloatingLabelEntry).FontColor = (Color)newValue;
		}

		static void HandleFontDisabledColorChanged(BindableObject bindable, object oldValue, object newValue)
		{
			// The new colour is only assigned back through the property while the control is
			// disabled.
			var floatingLabelEntry = bindable as FloatingLabelEntry;
			if (!floatingLabelEntry.IsEnabled)
			{
				floatingLabelEntry.FontDisabledColor = (Color)newValue;
			}
		}

		static void HandleReturnCommandParameterChanged(BindableObject bindable, object oldValue, object newValue)
		{
			(bindable as FloatingLabelEntry).ReturnCommandParameter = newValue;
		}

		/// <summary>
		/// A null command is ignored here, so the last non-null command stays in the property.
		/// </summary>
		static void HandleReturnCommandChanged(BindableObject bindable, object oldValue, object newValue)
		{
			var floatingLabelEntry = bindable as FloatingLabelEntry;
			if (newValue != null)
			{
				floatingLabelEntry.ReturnCommand = (System.Windows.Input.ICommand)newValue;
			}
		}

		/// <summary>
		/// Null keyboards are skipped, so EntryField keeps its current keyboard until a non-null
		/// one is bound.
		/// </summary>
		static void HandleKeyboardChanged(BindableObject bindable, object oldValue, object newValue)
		{
			var floatingLabelEntry = bindable as FloatingLabelEntry;
			if (newValue != null)
			{
				floatingLabelEntry.EntryField.Keyboard = (Keyboard)newValue;
			}
		}

		static void HandleReturnTypeChanged(BindableObject bindable, object oldValue, object newValue)
		{
			var floatingLabelEntry = bindable as FloatingLabelEntry;
			if (newValue != null)
			{
				floatingLabelEntry.ReturnType = (ReturnType)newValue;
			}
		}

		static void HandleIsPasswordChanged(BindableObject bindable, object oldValue, object newValue)
		{
			var floatingLabelEntry = bindable as FloatingLabelEntry;
			if (newValue != null)
			{
				floatingLabelEntry.EntryField.IsPassword = (bool)newValue;
			}
		}

		/// <summary>
		/// Tapping moves focus into the inner entry.
		/// </summary>
		void Handle_Tapped(object sender, EventArgs e)
		{
			EntryField.Focus();
		}

		/// <summary>
		/// The animation runs in a Task.Run callback and only when the entry is not focused. For
		/// example, text bound to "abc" on an unfocused field raises the caption, and text cleared
		/// to "" or null lowers it again. While the field is focused, the focus handlers decide the
		/// caption position.
		/// </summary>
		static void HandleTextChanged(BindableObject bindable, object oldValue, object newValue)
		{
			System.Threading.Tasks.Task.Run(async () =>
			{
				var floatingLabelEntry = bindable as FloatingLabelEntry;
				if (!floatingLabelEntry.EntryField.IsFocused)
				{
					if (!string.IsNullOrEmpty((string)newValue))
					{
						await floatingLabelEntry.TransitionToTitle();
					}
					else
					{
						await floatingLabelEntry.TransitionToPlaceholder();
					}
				}
			});
		}

		/// <summary>
		/// On losing focus the caption drops back only if there is no text, so a filled field keeps
		/// its title position.
		/// </summary>
		void Handle_Unfocused(object sender, FocusEventArgs e)
		{
			System.Threading.Tasks.Task.Run(async () =>
			{
				if (string.IsNullOrEmpty(Text))
				{
					await TransitionToPlaceholder();
				}
			});
		}

		/// <summary>
		/// Empty field: the caption floats up to make room for typing. Non-empty field: the caption
		/// is already up, so the cursor is moved to the end of the text on the main thread.
		/// </summary>
		void Handle_Focused(object sender, FocusEventArgs e)
		{
			System.Threading.Tasks.Task.Run(async () =>
			{
				if (string.IsNullOrEmpty(Text))
				{
					await TransitionToTitle();
				}
				else
				{
					Device.BeginInvokeOnMainThread(() => EntryField.CursorPosition = EntryField.Text.Length);
				}
			});
		}

		/// <summary>
		/// Walks up from the completing Entry until a FloatingLabelEntry or the top of the tree is
		/// found. Next then focuses the field named by NextFocusElementName, Done runs the return
		/// command, and any other ReturnType does nothing.
		/// </summary>
		void Handle_Completed(object sender, EventArgs e)
		{
			if (sender == null)
			{
				return;
			}

			var parent = (sender as Entry).Parent;
			while (parent != null && !(parent is FloatingLabelEntry))
			{
				if (parent.Parent != null)
				{
					parent = parent.Parent;
				}
				else
				{
					break;
				}
			}

			if (parent != null && parent is FloatingLabelEntry)
			{
				if ((parent as FloatingLabelEntry).ReturnType == ReturnType.Next)
				{
					FocusNextControl(parent as FloatingLabelEntry);
				}
				if ((parent as FloatingLabelEntry).ReturnType == ReturnType.Done)
				{
					RunCommand(parent as FloatingLabelEntry);
				}
			}
		}

		/// <summary>
		/// Picks the entry text colour from the enabled state.
		/// </summary>
		void SetEnabled(bool enabled)
		{
			if (enabled)
			{
				EntryField.TextColor = FontColor;
			}
			else
			{
				EntryField.TextColor = FontDisabledColor;
			}
		}

		/// <summary>
		/// All three animations start together and the returned task ends when all have finished.
		/// The caption moves 2 units left and up by 1.5 times its font size, so a 14-point label
		/// rises 21 units, and it scales to 80 percent while fading from FontTransitionColor to
		/// FontColor.
		/// </summary>
		Task TransitionToTitle()
		{
			var task1 = LabelField.TranslateTo(-2, -LabelField.FontSize * 1.5, _transitionTime, Easing.Linear);
			var task2 = LabelField.ScaleTo(0.8, _transitionTime, Easing.Linear);
			var task3 = ColorTransition(LabelField, FontTransitionColor, FontColor, _transitionTime, Easing.Linear);

			return Task.WhenAll(task1, task2, task3);
		}

		/// <summary>
		/// The exact reverse of TransitionToTitle: position and scale reset to the original values,
		/// and the colour fades from FontColor back to FontTransitionColor.
		/// </summary>
		Task TransitionToPlaceholder()
		{
			var task1 = LabelField.TranslateTo(0, 0, _transitionTime, Easing.Linear);
			var task2 = LabelField.ScaleTo(1, _transitionTime, Easing.Linear);
			var task3 = ColorTransition(LabelField, FontColor, FontTransitionColor, _transitionTime, Easing.Linear);

			return Task.WhenAll(task1, task2, task3);
		}

		/// <summary>
		/// The animation interpolates the whole packed number from ColorToDouble, not each channel
		/// on its own, and DoubleToColor unpacks every frame value. It returns false only if
		/// building or committing the animation throws.
		/// </summary>
		internal Task<bool> ColorTransition(Label label, Color fromColor, Color toColor, uint length = 250, Easing easing = null)
		{
			try
			{
				var animation = new Animation(c => label.TextColor = DoubleToColor(c), ColorToDouble(fromColor), ColorToDouble(toColor), easing);
				// The finished callback sets the label to toColor, so after the animation ends the
				// label shows the target colour exactly. The returned task
				// completes at once and does not wait for the animation.
				animation.Commit(this, "ColorTransition", 10, length, easing, (v, a) => label.TextColor = toColor);
				return Task.FromResult(true);
			}
			catch
			{
				return Task.FromResult(false);
			}
		}

		double ColorToDouble(Color color)
		{
			// Packs each channel as written into its own byte: A in bits 24-31, R in 16-23, G in
			// 8-15, B in 0-7. Color channels are doubles from 0 to 1, so each is scaled to 0-255
			// before packing; for example opaque white gives 0xFFFFFFFF.
			return (int)(color.A * 255) << 24 | (int)(color.R * 255) << 16 | (int)(color.G * 255) << 8 | (int)(color.B * 255);
		}

		/// <summary>
		/// Reverses ColorToDouble: the value is truncated to int, each channel is shifted down to
		/// the low byte, and the byte cast drops higher bits. For example, -1, which is 0xFFFFFFFF
		/// as an int, gives 255 in all four channels.
		/// </summary>
		Color DoubleToColor(double color)
		{
			var a = (byte)((int)color >> 24);
			var r = (byte)((int)color >> 16);
			var g = (byte)((int)color >> 8);
			var b = (byte)(int)color;

			return Color.FromRgba(r, g, b, a);
		}

		/// <summary>
		/// The name is taken from this control, and the search starts at the sender's parent. Each
		/// ancestor's name scope is searched in turn upward, and only the first match found gets
		/// focus. An empty name does nothing.
		/// </summary>
		void FocusNextControl(FloatingLabelEntry sender)
		{
			if (string.IsNullOrEmpty(NextFocusElementName))
			{
				return;
			}

			var parent = sender.Parent;
			while (parent != null)
			{
				var floatingLabelEntry = parent.FindByName<FloatingLabelEntry>(NextFocusElementName);
				if (floatingLabelEntry != null)
				{
					floatingLabelEntry.EntryField.Focus();
					break;
				}
				parent = parent.Parent;
			}
		}

		/// <summary>
		/// The command runs only when it is set and CanExecute accepts the same parameter that
		/// Execute then gets.
		/// </summary>
		void RunCommand(FloatingLabelEntry sender)
		{
			if (sender.ReturnCommand != null && sender.ReturnCommand.CanExecute(sender.ReturnCommandParameter))
			{
				sender.ReturnCommand.Execute(sender.ReturnCommandParameter);
			}
		}
	}
}
