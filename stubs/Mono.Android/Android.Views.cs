// Stand-in for Mono.Android's Android.Views, Android.Views.InputMethods, Android.Widget and Android.Graphics (the members the app calls).
using System;
using System.Collections.Generic;
using Android.Content;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Runtime;

namespace Android.Views
{
    public enum ViewStates { Visible = 0, Invisible = 4, Gone = 8 }

    [Flags]
    public enum SystemUiFlags
    {
        Visible = 0, LowProfile = 1, HideNavigation = 2, Fullscreen = 4, LayoutStable = 256,
        LayoutHideNavigation = 512, LayoutFullscreen = 1024, Immersive = 2048, ImmersiveSticky = 4096,
    }

    [Flags]
    public enum StatusBarVisibility { Visible = 0, Hidden = 1 }

    [Flags]
    public enum SoftInput { AdjustUnspecified = 0, AdjustResize = 16, AdjustPan = 32, AdjustNothing = 48, StateHidden = 2, StateVisible = 4 }

    public enum MotionEventActions { Down = 0, Up = 1, Move = 2, Cancel = 3, Outside = 4 }

    [Flags]
    public enum MetaKeyStates { None = 0 }

    public class MotionEvent : Java.Lang.Object
    {
        private readonly float _x, _y;

        private MotionEvent(MotionEventActions action, float x, float y, float rawX, float rawY)
        {
            Action = action; _x = x; _y = y; RawX = rawX; RawY = rawY;
        }

        public MotionEventActions Action { get; }
        public float RawX { get; }
        public float RawY { get; }
        public float GetX() => _x;
        public float GetY() => _y;

        /// <summary>A new touch event at screen point (x, y) (the raw coordinates are the same, as for an obtained event).</summary>
        public static MotionEvent Obtain(long downTime, long eventTime, [GeneratedEnum] MotionEventActions action, float x, float y, [GeneratedEnum] MetaKeyStates metaState) =>
            new MotionEvent(action, x, y, x, y);
    }

    public class WindowInsets : Java.Lang.Object { }

    public class View : Java.Lang.Object
    {
        private readonly List<View> _children = new List<View>();
        private ViewStates _visibility = ViewStates.Visible;
        private StatusBarVisibility _systemUi;
        private IOnSystemUiVisibilityChangeListener _systemUiListener;
        private float _x, _y;

        public View(Context context) { Context = context; }

        public View(IntPtr handle, JniHandleOwnership transfer) : base(handle, transfer) { }

        public Context Context { get; }
        public View Parent { get; private set; }
        public View RootView { get { var v = this; while (v.Parent != null) v = v.Parent; return v; } }
        public IReadOnlyList<View> Children => _children;
        public Drawable Background { get; set; }
        public bool IsFocused { get; private set; }
        /// <summary>
        /// Each view gets its own token when it is created. Android returns null until the view is
        /// attached to a window, so a token check such as HideSoftInputFromWindow succeeds here
        /// even for a detached view.
        /// </summary>
        public IBinder WindowToken { get; } = new Binder();
        public bool Enabled { get; set; } = true;

        public event EventHandler Click;
        public event EventHandler<LongClickEventArgs> LongClick;

        public ViewStates Visibility
        {
            get => _visibility;
            // Only this view hears the change. On Android a ViewGroup also passes
            // OnVisibilityChanged down to its children.
            set { if (_visibility == value) return; _visibility = value; OnVisibilityChanged(this, value); }
        }

        public StatusBarVisibility SystemUiVisibility
        {
            get => _systemUi;
            set { if (_systemUi == value) return; _systemUi = value; _systemUiListener?.OnSystemUiVisibilityChange(value); }
        }

        public void SetOnSystemUiVisibilityChangeListener(IOnSystemUiVisibilityChangeListener listener) => _systemUiListener = listener;

        public float GetX() => _x;
        public float GetY() => _y;
        public void SetX(float x) => _x = x;
        public void SetY(float y) => _y = y;

        public virtual void BringToFront()
        {
            if (Parent == null) return;
            Parent._children.Remove(this);
            Parent._children.Add(this);
        }

        public virtual void ClearFocus() { IsFocused = false; foreach (var c in _children) c.ClearFocus(); }

        /// <summary>
        /// Not an Android member. Android's AddView throws when the child already has a parent.
        /// This one re-parents the child without removing it from the old parent's list.
        /// </summary>
        public void AddChild(View child)
        {
            child.Parent = this;
            _children.Add(child);
            if (IsAttachedToWindow) child.DispatchAttachedToWindow(true);
        }

        public void RemoveChild(View child)
        {
            if (!_children.Remove(child)) return;
            child.Parent = null;
            if (child.IsAttachedToWindow) child.DispatchAttachedToWindow(false);
        }

        public bool IsAttachedToWindow { get; private set; }

        /// <summary>As on Android, a view put into a window hears OnVisibilityChanged with its visibility.</summary>
        internal void DispatchAttachedToWindow(bool attached)
        {
            IsAttachedToWindow = attached;
            if (attached) OnVisibilityChanged(this, Visibility);
            foreach (var c in _children.ToArray()) c.DispatchAttachedToWindow(attached);
        }

        public bool PerformClick() { Click?.Invoke(this, EventArgs.Empty); return Click != null; }


        /// <summary>Passes a touch event to this view (its OnTouchEvent); true when the view handles it.</summary>
        public virtual bool DispatchTouchEvent(MotionEvent e) => OnTouchEvent(e);

        /// <summary>
        /// Android's OnTouchEvent raises Click on the up event and respects Enabled. Here it only
        /// reports whether a Click or LongClick handler is attached and never raises either, so a
        /// dispatched touch performs no click.
        /// </summary>
        public virtual bool OnTouchEvent(MotionEvent e) => Click != null || LongClick != null;

        protected virtual void OnVisibilityChanged(View changedView, [GeneratedEnum] ViewStates visibility) { }

        public interface IOnApplyWindowInsetsListener
        {
            WindowInsets OnApplyWindowInsets(View v, WindowInsets insets);
        }

        public interface IOnSystemUiVisibilityChangeListener
        {
            void OnSystemUiVisibilityChange([GeneratedEnum] StatusBarVisibility visibility);
        }

        public class LongClickEventArgs : EventArgs { }
    }

    public class ViewGroup : View
    {
        public ViewGroup(Context context) : base(context) { }

        public void AddView(View child) => AddChild(child);
        public void RemoveView(View child) => RemoveChild(child);


        public virtual bool OnInterceptTouchEvent(MotionEvent e) => false;

        /// <summary>A gesture that starts on the group is first offered to OnInterceptTouchEvent, as on Android. The host
        /// touches a view itself, not a point among its children, so the group then handles the event in OnTouchEvent.</summary>
        public override bool DispatchTouchEvent(MotionEvent e)
        {
            if (e.Action == MotionEventActions.Down) OnInterceptTouchEvent(e);
            return OnTouchEvent(e);
        }
    }
}

namespace Android.Views.InputMethods
{
    [Flags]
    public enum HideSoftInputFlags { None = 0, ImplicitOnly = 1, NotAlways = 2 }

    [Flags]
    public enum ShowFlags { Implicit = 1, Forced = 2 }

    public class InputMethodManager : Java.Lang.Object
    {
        // The keyboard is not drawn: a request succeeds when it names a window or a view.

        public bool HideSoftInputFromWindow(IBinder windowToken, HideSoftInputFlags flags)
        {
            return windowToken != null;
        }

        public bool ShowSoftInput(View view, ShowFlags flags)
        {
            return view != null;
        }

        public void ToggleSoftInput(ShowFlags showFlags, HideSoftInputFlags hideFlags)
        {
        }
    }
}

namespace Android.Widget
{
    public enum ToastLength { Short = 0, Long = 1 }

    public class Toast : Java.Lang.Object
    {
        private Toast(Context context, string text, ToastLength duration) { Context = context; Text = text; Duration = duration; }

        public Context Context { get; }
        public string Text { get; }
        public ToastLength Duration { get; }

        public static Toast MakeText(Context context, string text, ToastLength duration) => new Toast(context, text, duration);

        public void Show() => AndroidHost.OnToast(this);
    }

    public class TextView : Android.Views.View
    {
        public TextView(Context context) : base(context) { }
        public string Text { get; set; }
    }

    public class Button : TextView
    {
        public Button(Context context) : base(context) { }
    }
}

namespace Android.Graphics
{
    public struct Color
    {
        public Color(byte r, byte g, byte b, byte a) { R = r; G = g; B = b; A = a; }
        public byte R { get; }
        public byte G { get; }
        public byte B { get; }
        public byte A { get; }
        public int ToArgb() => (A << 24) | (R << 16) | (G << 8) | B;
        public static implicit operator int(Color c) => c.ToArgb();

        public static Color Transparent => new Color(0, 0, 0, 0);
        public static Color Black => new Color(0, 0, 0, 255);
        public static Color White => new Color(255, 255, 255, 255);
    }
}

namespace Android.Graphics.Drawables
{
    public class Drawable : Java.Lang.Object { }

    public class GradientDrawable : Drawable
    {
        public int Color { get; private set; }
        public void SetColor(int argb) => Color = argb;
    }
}
