// Stand-in for Xamarin.Forms.Platform.Android's FormsAppCompatActivity: holds the loaded Application, makes it
// current, sends it start/sleep/resume with the activity's lifecycle, and gives the views that have an exported
// renderer (custom views) their renderer, the others a plain one, while they are on screen (platform-enabled),
// and the page on screen gets Appearing/Disappearing as the page renderers send them on a device.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;
using Android.Runtime;

namespace Xamarin.Forms.Platform.Android
{
    public class FormsAppCompatActivity : AndroidX.AppCompat.App.AppCompatActivity
    {
        private Application _application;
        private bool _started;
        private Page _visibleRoot, _visiblePage;
        private readonly Dictionary<VisualElement, IVisualElementRenderer> _renderers = new Dictionary<VisualElement, IVisualElementRenderer>();

        public FormsAppCompatActivity() { }

        public FormsAppCompatActivity(IntPtr handle, JniHandleOwnership transfer) : base(handle, transfer) { }


        protected void LoadApplication(Application application)
        {
            if (application == null) throw new ArgumentNullException(nameof(application));
            if (_application != null)
            {
                _application.DescendantAdded -= OnDescendantAdded;
                _application.DescendantRemoved -= OnDescendantRemoved;
                _application.PropertyChanging -= OnApplicationPropertyChanging;
                _application.PropertyChanged -= OnApplicationPropertyChanged;
            }
            _application = application;
            Application.SetCurrentApplication(application);
            application.DescendantAdded += OnDescendantAdded;
            application.DescendantRemoved += OnDescendantRemoved;
            application.PropertyChanging += OnApplicationPropertyChanging;
            application.PropertyChanged += OnApplicationPropertyChanged;
            if (application.MainPage != null) AttachRenderers(application.MainPage);
        }

        /// <summary>
        /// This only calls base, while Xamarin.Forms' activity sets up its own layout here; this
        /// stub builds renderers in LoadApplication instead.
        /// </summary>
        protected override void OnCreate(Bundle savedInstanceState) => base.OnCreate(savedInstanceState);

        protected override void OnStart()
        {
            base.OnStart();
            if (_application == null) return;
            if (!_started) { _started = true; _application.SendStart(); }
        }

        protected override void OnResume()
        {
            base.OnResume();
            UpdateVisiblePage();
        }

        protected override void OnStop()
        {
            base.OnStop();
            _application?.SendSleep();
        }

        protected override void OnRestart()
        {
            base.OnRestart();
            _application?.SendResume();
        }

        protected override void OnDestroy()
        {
            foreach (var r in new List<IVisualElementRenderer>(_renderers.Values)) r.Dispose();
            _renderers.Clear();
            base.OnDestroy();
        }

        public override void OnBackPressed()
        {
            var page = _application?.MainPage;
            if (page != null && page.SendBackButtonPressed()) return;
            base.OnBackPressed();
        }

        public override void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] Permission[] grantResults) =>
            base.OnRequestPermissionsResult(requestCode, permissions, grantResults);

        protected override void OnActivityResult(int requestCode, [GeneratedEnum] global::Android.App.Result resultCode, global::Android.Content.Intent data) =>
            base.OnActivityResult(requestCode, resultCode, data);

        public override void OnConfigurationChanged(Configuration newConfig) => base.OnConfigurationChanged(newConfig);

        private void OnDescendantAdded(object sender, ElementEventArgs e)
        {
            AttachRenderers(e.Element);
            if (e.Element is Page) PostUpdateVisiblePage();
        }

        private void OnDescendantRemoved(object sender, ElementEventArgs e)
        {
            DetachRenderers(e.Element);
            if (e.Element is Page) PostUpdateVisiblePage();
        }

        private void PostUpdateVisiblePage() => new Handler(Looper.MainLooper).Post(UpdateVisiblePage);

        /// <summary>The page the user sees: the top modal page or the main page, followed into its current page.</summary>
        public Page VisiblePage => Leaf(VisibleRoot());

        private Page VisibleRoot() => _application?.MainPage?.Navigation.ModalStack.LastOrDefault() ?? _application?.MainPage;

        private static Page Leaf(Page page)
        {
            while (true)
            {
                if (page is IPageContainer<Page> container && container.CurrentPage != null && container.CurrentPage != page) page = container.CurrentPage;
                else if (page is FlyoutPage flyout && flyout.Detail != null) page = flyout.Detail;
                else return page;
            }
        }

        private void UpdateVisiblePage()
        {
            if (_application == null || LifecycleState != "resumed") return;
            var root = VisibleRoot();
            var leaf = Leaf(root);
            if (root == _visibleRoot && leaf == _visiblePage) return;
            if (root != _visibleRoot) _visibleRoot?.SendDisappearing();
            else _visiblePage?.SendDisappearing();
            _visibleRoot = root;
            _visiblePage = leaf;
            root?.SendAppearing();
            leaf?.SendAppearing();
        }

        private void OnApplicationPropertyChanging(object sender, Xamarin.Forms.PropertyChangingEventArgs e)
        {
            if (e.PropertyName == nameof(Application.MainPage) && _application.MainPage != null) DetachRenderers(_application.MainPage);
        }

        private void OnApplicationPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName != nameof(Application.MainPage)) return;
            if (_application.MainPage != null) AttachRenderers(_application.MainPage);
            PostUpdateVisiblePage();
        }

        private void DetachRenderers(Element root)
        {
            foreach (var child in ((IElementController)root).LogicalChildren) DetachRenderers(child);
            if (root is VisualElement ve && _renderers.TryGetValue(ve, out var renderer))
            {
                _renderers.Remove(ve);
                renderer.View.Parent?.RemoveChild(renderer.View);
                renderer.Dispose();
            }
        }

        /// <summary>As on a device, every visual element gets a renderer (its exported one, or a plain view), placed in its parent's.</summary>
        private void AttachRenderers(Element root)
        {
            if (root is VisualElement ve)
            {
                ve.IsPlatformEnabled = true;
                if (!_renderers.ContainsKey(ve))
                {
                    var renderer = Platform.CreateRendererWithContext(ve, this);
                    _renderers[ve] = renderer;
                    (ParentRendererView(ve) ?? Window.DecorView).AddChild(renderer.View);
                }
            }
            foreach (var child in ((IElementController)root).LogicalChildren) AttachRenderers(child);
        }

        private global::Android.Views.View ParentRendererView(Element element)
        {
            for (var p = element.Parent; p != null; p = p.Parent)
                if (p is VisualElement pv && _renderers.TryGetValue(pv, out var r)) return r.View;
            return null;
        }
    }
}
